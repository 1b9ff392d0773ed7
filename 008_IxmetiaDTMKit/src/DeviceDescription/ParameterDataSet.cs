/*
 * Keeps a set of parameter values in a Hashtable keyed by Parameter, along with validity, data-set
 * state and data-source state. GetCopy clones the set into an edit copy whose Parent is the
 * source. It also wires change events from the source values to the copy's values, and from each
 * copy value to the copy values that depend on it. PrepareToRelease must be called on that same
 * source with that copy to remove the wiring. Check validates the writable values and collects
 * error text. Save copies modified or all values from an edit set into an instance set, rechecks
 * the edit set and raises the save notifications.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Ixmetia.ProtocolContract;
using Ixmetia.DTMKit.FDT;
using Ixmetia.DTMKit.Trace;
using Ixmetia.Common.Remoting;

namespace Ixmetia.DTMKit.DeviceDescription
{
    /// <summary>
    /// Values are ParameterValue objects created or cloned with this set as their owner. Keys are
    /// looked up through the Parameter's own hashing and equality.
    /// </summary>
    public class ParameterDataSet : RemotingObject, IParameterDataSetBase
    {
        /// <summary>
        /// Signature of DataSetSaveRequestEvent; SaveDataSet passes the edit set that is doing the
        /// saving.
        /// </summary>
        public delegate void DataSetSaveRequestDelegate(ParameterDataSet ds);

        /// <summary>
        /// Live table, not a snapshot: other instances read it directly in CopyFrom, GetCopy,
        /// PrepareToRelease, Compare and CopyParameterValues.
        /// </summary>
        protected Hashtable Parameters { get { return mParameters; } }
        /// <summary>
        /// A public delegate field rather than an event, so assigning to it replaces all earlier
        /// subscribers. It is raised on every SaveDataSet call, even when no value was copied.
        /// </summary>
        public DataSetSaveRequestDelegate DataSetSaveRequestEvent;
        /// <summary>
        /// Raised from the DataSetState setter on each assignment, including one that leaves the
        /// state unchanged.
        /// </summary>
        public event DataSetStateChangedEventHandler DataSetStateChangedEvent;

        public Parameter[] ParameterList {
            get
            {
                // Returns a fresh array of the keys in Hashtable enumeration order, which is not
                // insertion order. Changing the array does not change the set.
                Parameter[] parameters = new Parameter[mParameters.Count];
                mParameters.Keys.CopyTo(parameters, 0);
                return parameters;
            }
        }

        public ParameterValue this[Parameter parameter]
        {
            // Returns null for a parameter that is not in the set. The setter adds or replaces,
            // whereas Add throws on a key that is already present.
            get { return (ParameterValue)mParameters[parameter]; }
            set { mParameters[parameter] = value; }
        }

        public bool Valid
        {
            get { return mValid; }

            // Check also overwrites this with its overall result.
            set { this.mValid = value; }
        }

        private DataSetState mDataSetState;
        public DataSetState DataSetState
        {
            get { return mDataSetState; }
            set
            {
                // The state is stored before handlers run, so handlers that read DataSetState see
                // the new value.
                mDataSetState = value;
                if (DataSetStateChangedEvent != null)
                {
                    DataSetStateChangedEvent(this, new DataSetChangedEventArgs(value));
                }
            }
        }

        private DataSourceState mDataSourceState;
        public DataSourceState DataSourceState
        {
            get { return mDataSourceState; }

            // No notification here, unlike DataSetState; CopyFrom carries this value into clones.
            set { mDataSourceState = value; }
        }

        Hashtable mParameters = new Hashtable();
        bool mValid = true;
        /// <summary>
        /// Pipe-separated error text, rebuilt by each Check call; it stays empty while every
        /// checked value is valid.
        /// </summary>
        string mValidityInfo = "";
        
        public ParameterDataSet(ParameterDataSet parent, bool isOnline)
        {
            mParent = parent;
            mIsOnlineData = isOnline;
            // Each instance, clones included, gets a new GUID, so UniqueId tells an edit copy
            // apart from its Parent.
            mUniqueId = Guid.NewGuid().ToString();
        }

        ParameterDataSet mParent;
        public ParameterDataSet Parent
        {
            get { return mParent; }
        }

        bool mIsOnlineData; //if false, contains offline data
        public bool IsOnlineData
        {
            get { return mIsOnlineData; }
            // Copies made by GetCopy subscribe to this event and set their own IsOnlineData in
            // turn. A change on a source therefore reaches its copies and, through them, copies of
            // those copies.
            set { mIsOnlineData = value;
            if (OnlineStateChangedEvent != null)
                OnlineStateChangedEvent(mIsOnlineData);
            }
            
        }
        string mUniqueId;
        ///<summary>check for existing unsaved and modified parameters</summary>
        public bool ExistsUnsavedParameters
        {
            get
            {
                // Stops at the first modified writable value; an empty set gives false.
                foreach (Parameter parameter in mParameters.Keys)
                {
                    if (this.IsParameterModifiedAndNotReadOnly(parameter))
                        return true;
                }
                return false;
            }
        }
        ///<summary>List of modified and not readonly Parameters</summary>
        public List<Parameter> ModifiedParameters
        {
            get
            {
                // Builds a new list on each call, so callers may change it without affecting the
                // set.
                List<Parameter> modifiedNotReadOnlyParameters = new List<Parameter>();
                foreach (Parameter parameter in mParameters.Keys)
                {
                    if (this.IsParameterModifiedAndNotReadOnly(parameter))
                        modifiedNotReadOnlyParameters.Add(parameter);
                }
                return modifiedNotReadOnlyParameters;
            }
        }


        public bool IsParameterModifiedAndNotReadOnly(Parameter p)
        {
            // p must be a key of this set; Read returns null for other parameters, and reading
            // Modified would then throw.
            if (Read(p).Modified && (!p.ReadOnly)) 
                return true;

            return false;
        }

        void CopyFrom(ParameterDataSet dataSet)
        {
            // Replaces all contents with those of dataSet. Validity, source state and info are
            // assigned to fields directly, but the data-set state goes through the property, so
            // DataSetStateChangedEvent fires on this set.
            mValid = dataSet.Valid;
            mDataSourceState = dataSet.DataSourceState;
            mParameters.Clear();
            mValidityInfo = dataSet.ValidityInfo;
            DataSetState = dataSet.DataSetState;
            foreach (Parameter parameter in dataSet.Parameters.Keys)
            {
                    // Each value comes from ParameterValue.Clone with this set passed as owner,
                    // and is added under the same key.
                    ParameterValue data = dataSet.Read(parameter).Clone(this);
                    mParameters.Add(parameter, data);
            }
        }

        ParameterDataSet Clone(bool isonline)
        {
            // The clone's Parent is this set, and its online flag comes from the argument rather
            // than from this set.
            ParameterDataSet ds = new ParameterDataSet(this, isonline);
            ds.CopyFrom(this);
            return ds;
        }

        public bool Add(Parameter parameter, object objVal)
        {
            // Hashtable.Add throws ArgumentException when the parameter is already present, so a
            // true result only means no exception occurred.
            mParameters.Add(parameter, new ParameterValue(parameter, this, objVal));
            return true;
        }

        public bool Add(Parameter parameter, ParameterValue paramValue)
        {
            mParameters.Add(parameter, paramValue);
            return true;
        }

        public ParameterValue Read(Parameter parameter)
        {
            // Null when the parameter is not in the set; the methods here dereference the result
            // directly, so each parameter they pass must be present.
            return (ParameterValue)mParameters[parameter];
        }

        public delegate void OnlineStateChangedEventHandler(bool isOnline);
        public event OnlineStateChangedEventHandler OnlineStateChangedEvent;

        ///a dataset preview for online or parametrization
        ///offline preview for offline parameter
        ///online preview for online parameter
        public ParameterDataSet GetCopy(bool eventsLinked, bool isonline)
        {
            
            // The copy follows later IsOnlineData changes on this set through
            // OnIsOnlineDataChangedHandler, whatever eventsLinked says.
            ParameterDataSet editDataSet = this.Clone(isonline);
            this.OnlineStateChangedEvent += editDataSet.OnIsOnlineDataChangedHandler;
            

            foreach (Parameter item in editDataSet.Parameters.Keys)
            {
                // Handlers below are attached by key, to the copy's value for the same parameter
                // and to the copy's values of related parameters. Every referenced parameter must
                // therefore also be in the copy.
                ParameterValue writeData = editDataSet.Read(item);

                //pragmatic solution without any semantic checks of the inserted cloned ParameterValue into the destination parameter set
                if (eventsLinked)
                    this.Read(item).ParameterChangedEvent += writeData.OnInstanceParameterChanged;
                
                //number units
                ParameterNumber parameterNumber = item as ParameterNumber;
                // For a number parameter, each parameter in UnitRefParams gets OnUnitChanged when
                // this value changes. For example, if A lists B and C, a change of A in the copy
                // notifies B and C in the copy.
                if (parameterNumber != null)
                {
                    ///parameter has listed units, some listed according name of another number parameter
                    foreach (ParameterNumber unitRefParam in parameterNumber.UnitRefParams)
                    {
                        ParameterValue dependentWriteData = editDataSet.Read(unitRefParam);
                        writeData.ParameterChangedEvent += dependentWriteData.OnUnitChanged;
                    }

                }

                //dependencies
                if (item != null && item.Dependency.DependentParameters != null && item.Dependency.DependentParameters.Count > 0)
                {
                    // Plain dependencies get OnParameterChanged; the Count test only skips empty
                    // lists.
                    foreach (Parameter dependentParameter in item.Dependency.DependentParameters)
                    {
                        ParameterValue dependentWriteData = editDataSet.Read(dependentParameter);
                        writeData.ParameterChangedEvent += dependentWriteData.OnParameterChanged;
                    }
                }

                if (item != null && item.Dependency.DependentEnumParameters != null && item.Dependency.DependentEnumParameters.Count > 0)
                {
                    // Enum dependencies are wired the same way, but with OnParameterEnumChanged.
                    foreach (Parameter dependentParameter in item.Dependency.DependentEnumParameters)
                    {
                        ParameterValue dependentWriteData = editDataSet.Read(dependentParameter);
                        writeData.ParameterChangedEvent += dependentWriteData.OnParameterEnumChanged;
                    }
                }
            }

            return editDataSet;
        }

        private void OnIsOnlineDataChangedHandler(bool isOnline)
        {
            // Runs on the copy; setting the property raises the copy's own event, which reaches
            // any copies made from it.
            this.IsOnlineData = isOnline;
        }

        ///release writedata from all eventexecutors
        public void PrepareToRelease(ParameterDataSet editDataSet)
        {
            // Walks the copy's keys and removes the handlers added in GetCopy for instance
            // changes, units and plain dependencies. Removing a handler that was never added, as
            // when GetCopy ran with eventsLinked false, has no effect.
            foreach (Parameter parameter in editDataSet.Parameters.Keys)
            {
                ParameterValue writeData = editDataSet.Read(parameter);
                this.Read(parameter).ParameterChangedEvent -= writeData.OnInstanceParameterChanged;

                //number units
                ParameterNumber parameterNumber = parameter as ParameterNumber;
                if (parameterNumber != null)
                {
                    ///parameter has listed units, some listed according name of another number parameter
                    foreach (ParameterNumber unitRefParam in parameterNumber.UnitRefParams)
                    {
                        ParameterValue dependentWriteData = editDataSet.Read(unitRefParam);
                        writeData.ParameterChangedEvent -= dependentWriteData.OnUnitChanged;
                    }

                }

                if (parameter != null && parameter.Dependency.DependentParameters != null)
                {
                    foreach (Parameter dependentParameter in parameter.Dependency.DependentParameters)
                    {
                        ParameterValue dependentWriteData = editDataSet.Read(dependentParameter);
                        writeData.ParameterChangedEvent -= dependentWriteData.OnParameterChanged;
                    }
                }
            }
            // After this, the copy no longer follows this set's online flag.
            OnlineStateChangedEvent -= editDataSet.OnIsOnlineDataChangedHandler;
        }

        public string ValidityInfo
        {
            get { return mValidityInfo; }
            set { mValidityInfo = value; }
        }

        public string UniqueId
        {
            get { return mUniqueId; }
            
        }

        ///check the parameter values to be in the correct range and data type
        public bool Check()
        {
            bool bValid = true;
            // Reset first so the text describes only this run.
            mValidityInfo = "";
            
            ParameterValue data = null;
            foreach (Parameter param in Parameters.Keys)
            {
                data = Read(param);
                // Read-only values are skipped, so their Valid flags keep whatever they held
                // before.
                if( !param.ReadOnly ) 
                {
                    ///if paramvalue is invalid, leaf the exact instructions additionally
                    string info = "";
                    // ParameterValue.Check reports the reason through info, and its result is
                    // stored on the value.
                    bool valid = data.Check(ref info);
                    data.Valid = valid;
                    if (!valid)
                    {
                        bValid = false;
                        if (info != null && info.Length > 0)
                        {
                            if (mValidityInfo.Length > 0) mValidityInfo += "|";
                            // Entries take the form Name(ID):info and are joined by a pipe; for
                            // example, two failing parameters give A(1):x|B(2):y. Invalid values
                            // with empty info add no text.
                            mValidityInfo += param.Name + "(" + param.ID + "):" + info;
                        }
                    }
                }
            }

            Valid = bValid;
            // After each Check the state becomes ValidModified or InvalidModified, even when
            // nothing was modified, and the change event fires.
            SetDataSetState(bValid);
            return bValid;
        }
        private void SetDataSetState(bool dataSetValid)
        {
            if (dataSetValid)
                DataSetState = DataSetState.ValidModified;
            else
                DataSetState = DataSetState.InvalidModified;
        }

        public bool Save(ParameterDataSet instanceDataSet, bool saveAll)
        {
            // Passes this set's live key collection, which is also what Saved handlers on the
            // instance receive.
            return Save(instanceDataSet, mParameters.Keys, saveAll);
        }

        ///check the edit version parameters on valid range
        ///update the instance and entity version parameters only, if the parameters are valid and modified
        public bool Save(ParameterDataSet instanceDataSet, ICollection parameters, bool saveAll)
        {
            bool bValid = true;

            // Values are pushed first. Check then runs over this whole edit set, not just the
            // saved values, and its info and result are copied to the instance only when something
            // was saved.
            bool isParamSaved = SaveDataSet(instanceDataSet, parameters, saveAll);
            
            bValid = Check(); //completely check, not only changed parameters!
            if (isParamSaved)
            {
                instanceDataSet.ValidityInfo = mValidityInfo;
                instanceDataSet.SetDataSetState(bValid);
            }

            // Reports whether any value was copied, not whether the set is valid; validity is read
            // from Valid or DataSetState.
            return isParamSaved;
        }

        private bool SaveDataSet(ParameterDataSet instanceDataSet, ICollection parameters, bool saveAll)
        {
            int parametercount = 0;
            foreach (Parameter parameter in parameters)
            {
                // Both sets must contain every parameter in the collection.
                ParameterValue editParameterValue = Read(parameter);
                ParameterValue instanceParameterValue = instanceDataSet.Read(parameter);
                // && binds tighter than ||, so saveAll copies every listed parameter, read-only
                // ones included. Otherwise only modified writable parameters are copied.
                if (saveAll || editParameterValue.Modified && !parameter.ReadOnly)
                {
                    // The edit value's Modified flag is cleared before its value is written to the
                    // instance, and the instance value takes over the edit value's Valid flag.
                    editParameterValue.Modified = false;
                    instanceParameterValue.SetValue(editParameterValue.Value, false, true, false);
                    instanceParameterValue.Valid = editParameterValue.Valid;
                    parametercount++;
                }
            }

            // Both notifications happen even when nothing was copied, and Saved receives the whole
            // collection passed in, not only the copied parameters.
            OnDatasetSaveRequestEvent();
            ///tell editdataset to remove from modified list
            instanceDataSet.OnSaved(parameters, saveAll);

            return (parametercount > 0);
        }
        
        private void OnDatasetSaveRequestEvent()
        {
            if (DataSetSaveRequestEvent != null)
                DataSetSaveRequestEvent(this);
        }

        public event EventHandler<DataSetSavedEventArgs> Saved;

        public virtual void OnSaved(System.Collections.ICollection parameters, bool saveAll)
        {
            // Virtual, so subclasses can change how Saved is raised; handlers get the collection
            // and the flag as passed.
            if (Saved != null)
                Saved(this, new DataSetSavedEventArgs(parameters, saveAll));
        }

        public bool Compare(ParameterDataSet comparisonDataSet)
        {
            bool bRes = true;
            // Checks only this set's writable parameters, so extra parameters in comparisonDataSet
            // are ignored and the result is not symmetric. The first difference ends the loop.
            foreach (Parameter param in mParameters.Keys)
            {
                if (!param.ReadOnly)
                {
                    if (!comparisonDataSet.Parameters.ContainsKey(param))
                    {
                        bRes = false;
                        break;
                    }
                    ParameterValue thisParamValue = Read(param);
                    ParameterValue compParamValue = comparisonDataSet.Read(param);
                    if (thisParamValue != null && compParamValue != null)
                    {
                        // Values are compared by their ToString text, so an int 5 and a string "5"
                        // count as equal.
                        if (!thisParamValue.Value.ToString().Equals(compParamValue.Value.ToString()))
                        {
                            bRes = false;
                            break;
                        }
                    }
                    else
                    {
                        // A missing value on either side counts as a difference.
                        bRes = false;
                        break;
                    }
                }
            }

            return bRes;
        }

        /// <summary>
        /// Copies the parameter values from this data set into the specified data set. 
        /// N.B. This method does not check the ParameterDataSetState
        /// </summary>
        /// <param name="destinationDataSet"></param>
        public void CopyParameterValues(ParameterDataSet destinationDataSet)
        {
            foreach (Parameter ParameterRead in this.Parameters.Keys)
            {
                ParameterValue sourceDataSetParameterValue = Read(ParameterRead);
                // Parameters absent from the destination are skipped; this method itself sets no
                // data-set state or validity.
                if (destinationDataSet.Parameters.Contains(ParameterRead))
                {
                    destinationDataSet.Read(ParameterRead).SetValue(sourceDataSetParameterValue.Value, false, false, false);
                }
            }
        }

        /// <summary>
        /// Remove a parameter value from the list.
        /// Used when read back an online parameter set so that parameter values do not get overwritten.
        /// </summary>
        /// <param name="parameter">The parameter to remove</param>
        public void Remove(Parameter parameter)
        {
            if (mParameters.Contains(parameter))
                mParameters.Remove(parameter);
        }

        // Undoes the modified parameters in the dataset
        public void UndoModifiedParameters()
        {
            // parent contains stored edit version of modified parameters
            Parent.Save(this, true);
        }
    }

    /// <summary>
    /// Carries the arguments of OnSaved. Parameters holds the very collection passed to Save, which
    /// for the three-argument call from the two-argument overload is the edit set's live key
    /// collection.
    /// </summary>
    public class DataSetSavedEventArgs : EventArgs
    {
        public bool SaveAll { get; private set; }
        public System.Collections.ICollection Parameters { get; private set; }

        public DataSetSavedEventArgs(System.Collections.ICollection parameters, bool saveAll)
        {
            this.SaveAll = saveAll;
            this.Parameters = parameters;
        }            
    }

}
