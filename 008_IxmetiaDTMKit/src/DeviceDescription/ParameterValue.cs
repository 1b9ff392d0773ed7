using System;
using System.Globalization;
using Ixmetia.DTMKit.Controls.Parameter;
using Ixmetia.DTMKit.FDT;

namespace Ixmetia.DTMKit.DeviceDescription
{
    /// <summary>
    /// The value of one parameter in one data set, with its modified and valid flags. Every change
    /// is announced by ParameterChangedEvent.
    /// </summary>
    public class ParameterValue
    {
        public delegate void ParameterChangedHandler(ParameterChangedEventArgs e);
        public delegate void PartnerControlChangedDelegate(ParameterControl partnerControl);

        private readonly Parameter mParameter;
        private readonly ParameterDataSet mDataSet;
        private object mValue;
        private bool mValid = true;

        public event ParameterChangedHandler ParameterChangedEvent;
        public event PartnerControlChangedDelegate PartnerControlChanged;

        public ParameterValue(Parameter parameter, ParameterDataSet dataSet, object value)
        {
            mParameter = parameter;
            mDataSet = dataSet;
            mValue = value;
        }

        public Parameter ParameterRef { get { return mParameter; } }
        public ParameterDataSet DataSet { get { return mDataSet; } }
        public object Value { get { return mValue; } }
        /// <summary>Changed by the user and not saved yet.</summary>
        public bool Modified { get; set; }

        public bool Valid
        {
            get { return mValid; }
            set
            {
                if (mValid != value)
                {
                    mValid = value;
                    Raise(ChangeElement.ValidityChanged);
                }
            }
        }

        /// <summary>The value as shown: the enum entry's text, else the invariant text of the value.</summary>
        public string DisplayValue
        {
            get
            {
                if (mValue == null)
                    return "";
                if (mParameter.Enum != null)
                {
                    Ixmetia.Common.Localization.Label label = mParameter.Enum[Convert.ToInt64(mValue, CultureInfo.InvariantCulture)];
                    if (label != null)
                        return label.Text.Value;
                }
                return Convert.ToString(mValue, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>A copy of the value for another data set.</summary>
        public ParameterValue Clone(ParameterDataSet dataSet)
        {
            ParameterValue copy = new ParameterValue(mParameter, dataSet, mValue);
            copy.Modified = Modified;
            copy.mValid = mValid;
            return copy;
        }

        /// <summary>A user edit.</summary>
        public void SetValue(object value)
        {
            SetValue(value, true, false, false);
        }

        /// <summary>
        /// Sets the value and the modified flag and announces the change: as an upload, a change
        /// of the instance (saved) value, or an edit.
        /// </summary>
        public void SetValue(object value, bool modified, bool isInstanceValue, bool isUpload)
        {
            mValue = value;
            Modified = modified;
            Raise(isUpload ? ChangeElement.UploadValueChanged
                : isInstanceValue ? ChangeElement.InstanceValueChanged : ChangeElement.ValueChanged);
        }

        /// <summary>
        /// Sets the value from its shown text (an enum entry's text or a number); false when the
        /// text does not convert.
        /// </summary>
        public bool SetDisplayValue(string text, bool isUpload)
        {
            object value;
            if (mParameter.Enum != null)
            {
                long? key = mParameter.Enum.KeyOf(text);
                if (!key.HasValue)
                    return false;
                value = key.Value;
            }
            else if (ParameterDataTypeUtil.IsStringOrPackedString(mParameter.DataType) || mParameter.DataType == ParameterDataType.None)
            {
                value = text;
            }
            else
            {
                try
                {
                    value = Convert.ChangeType(text, ParameterDataTypeUtil.GetDotNetType(mParameter.DataType), CultureInfo.InvariantCulture);
                }
                catch (Exception)
                {
                    return false;
                }
            }
            SetValue(value, isUpload ? false : Modified, false, isUpload);
            return true;
        }

        /// <summary>Checks the value and sets Valid.</summary>
        public bool Check()
        {
            string info = "";
            Valid = Check(ref info);
            return Valid;
        }

        /// <summary>
        /// Valid when the value fits the data type (numbers in range, strings not longer than
        /// the byte length); info tells why not.
        /// </summary>
        public bool Check(ref string info)
        {
            try
            {
                if (mValue == null)
                {
                    info = "no value";
                    return false;
                }
                if (ParameterDataTypeUtil.IsStringOrPackedString(mParameter.DataType))
                {
                    if (mParameter.ByteLength > 0)
                        ParameterDataTypeUtil.GetValueAsBytesForHartDtm(mValue, mParameter.DataType, mParameter.ByteLength);
                }
                else if (mParameter.DataType != ParameterDataType.None)
                {
                    ParameterDataTypeUtil.GetNumeralValueAsBigEndianBytes(mValue, mParameter.DataType);
                }
                return true;
            }
            catch (Exception ex)
            {
                info = ex.Message;
                return false;
            }
        }

        public void RaisePartnerControlChangedEvent(ParameterControl partnerControl)
        {
            if (PartnerControlChanged != null)
                PartnerControlChanged(partnerControl);
        }

        /// <summary>
        /// The instance (saved) value changed: an edit copy that the user has not changed follows it.
        /// </summary>
        public void OnInstanceParameterChanged(ParameterChangedEventArgs e)
        {
            if (e.ChangedElement == ChangeElement.ValidityChanged)
                return;
            if (!Modified)
            {
                mValue = e.NewValue;
                Raise(e.ChangedElement == ChangeElement.UploadValueChanged ? ChangeElement.UploadValueChanged : ChangeElement.InstanceValueChanged);
            }
        }

        /// <summary>The value of this parameter's unit parameter changed.</summary>
        public void OnUnitChanged(ParameterChangedEventArgs e)
        {
            Raise(ChangeElement.UnitChanged);
        }

        /// <summary>The value of a parameter this one depends on changed.</summary>
        public void OnParameterChanged(ParameterChangedEventArgs e)
        {
            Raise(ChangeElement.DependentParameterChanged);
        }

        /// <summary>The value of a parameter this one's enum depends on changed.</summary>
        public void OnParameterEnumChanged(ParameterChangedEventArgs e)
        {
            mParameter.OnParameterEnumChanged();
        }

        private void Raise(ChangeElement element)
        {
            if (ParameterChangedEvent != null)
                ParameterChangedEvent(new ParameterChangedEventArgs(element, mValue, this));
        }
    }

    public class ParameterChangedEventArgs : EventArgs
    {
        public ChangeElement ChangedElement { get; private set; }
        public object NewValue { get; private set; }
        public ParameterValue Source { get; private set; }

        public ParameterChangedEventArgs(ChangeElement changedElement, object newValue, ParameterValue source)
        {
            ChangedElement = changedElement;
            NewValue = newValue;
            Source = source;
        }
    }

    public class DataSetChangedEventArgs : EventArgs
    {
        public DataSetState CurrentDataSetState { get; private set; }

        public DataSetChangedEventArgs(DataSetState state)
        {
            CurrentDataSetState = state;
        }
    }

    public delegate void ParameterValidEventHandler(ParameterValidEventArgs e);

    public class ParameterValidEventArgs : EventArgs
    {
        public bool Valid { get; private set; }
        public int SlotAddress { get; private set; }
        public string FailureText { get; private set; }

        public ParameterValidEventArgs(bool valid, int slotAddress, string failureText)
        {
            Valid = valid;
            SlotAddress = slotAddress;
            FailureText = failureText;
        }
    }
}
