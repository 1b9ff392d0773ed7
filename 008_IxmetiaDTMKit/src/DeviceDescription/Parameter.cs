using System;
using System.Collections;
using System.Collections.Generic;
using Ixmetia.Common.Localization;
using Ixmetia.DTMKit.FDT;

namespace Ixmetia.DTMKit.DeviceDescription
{
    /// <summary>
    /// Data types of device values.
    /// </summary>
    public enum ParameterDataType
    {
        None,
        Boolean,
        Int8,
        UInt8,
        Enum8,
        Int16,
        UInt16,
        Enum,
        UInt24,
        Int32,
        UInt32,
        Int64,
        UInt64,
        Float32,
        Float64,
        String,
        PackedString
    }

    /// <summary>
    /// Describes one device parameter: its identity, texts, data type, access and dependencies.
    /// The values live in a ParameterDataSet.
    /// </summary>
    public class Parameter
    {
        private readonly ParameterDependency mDependency = new ParameterDependency();

        public Parameter(string id, string name, uint slotAddress, ParameterDataType dataType, Label label)
        {
            ID = id;
            Name = name;
            SlotAddress = slotAddress;
            DataType = dataType;
            Label = label;
        }

        public string ID { get; private set; }
        public string Name { get; private set; }
        /// <summary>Address of the value in the device.</summary>
        public uint SlotAddress { get; private set; }
        public int DeviceAddressIndex { get; set; }
        public ParameterDataType DataType { get; private set; }
        /// <summary>Byte length of string values in the device.</summary>
        public int ByteLength { get; set; }
        public Label Label { get; private set; }
        public bool ReadOnly { get; set; }
        /// <summary>Rights that allow editing; null allows everyone.</summary>
        public IAccessRights EditRights { get; set; }
        /// <summary>Read cyclically while the window is online.</summary>
        public bool IsAutoRefresh { get; set; }
        /// <summary>Shown only online (true), only offline (false) or always (null).</summary>
        public bool? OnlineOnly { get; set; }
        public ParameterEnum Enum { get; set; }
        public bool IsFunction { get; set; }
        public string LinkFunctionId { get; set; }
        public bool HasFunctionInputParameters { get; set; }
        public object DefaultValue { get; set; }
        public ParameterDependency Dependency { get { return mDependency; } }

        /// <summary>Other parameters' visibility depends on this parameter's value.</summary>
        public bool IsDependencyParameter
        {
            get { return mDependency.DependentParameters.Count > 0 || mDependency.DependentEnumParameters.Count > 0; }
        }

        /// <summary>Raised when the entries of the parameter's enum change.</summary>
        public event ParameterEnumChangedHandler ParameterEnumChanged;

        public void OnParameterEnumChanged()
        {
            if (ParameterEnumChanged != null)
                ParameterEnumChanged(this, new ParameterEnumChangedEventArgs());
        }

        /// <summary>True when the parameter's dependency condition holds in the data set.</summary>
        public bool IsAvailable(ParameterDataSet dataSet)
        {
            return mDependency.CompareDependencyValue(dataSet);
        }

        /// <summary>
        /// Editable when not read-only and, where edit rights are set, the user has them.
        /// </summary>
        public bool IsEditEnabled(ParameterDataSet dataSet, IAccessRights userRights)
        {
            if (ReadOnly)
                return false;
            if (EditRights != null && userRights != null && !userRights.Check(EditRights))
                return false;
            return IsAvailable(dataSet);
        }

        /// <summary>
        /// Shown in the given mode: an online-only parameter needs direct device access, an
        /// offline-only one its absence; with checkAccessRights the rights must allow editing.
        /// </summary>
        public bool CheckVisibility(bool isDirectDeviceAccess, bool isDirectMode, IAccessRights rights, bool checkAccessRights)
        {
            if (OnlineOnly.HasValue && OnlineOnly.Value != (isDirectDeviceAccess || isDirectMode))
                return false;
            if (checkAccessRights && EditRights != null && rights != null && !rights.Check(EditRights))
                return false;
            return true;
        }

        /// <summary>Asks for the parameter's value to be read (false) or written (true).</summary>
        public event EventHandler<ParameterIORequestEventArgs> ParameterIORequest;

        public void OnParameterIORequest(ParameterDataSet dataSet, bool isDownload)
        {
            if (ParameterIORequest != null)
                ParameterIORequest(this, new ParameterIORequestEventArgs(dataSet, isDownload));
        }

        public override string ToString()
        {
            return ID;
        }
    }

    public class ParameterIORequestEventArgs : EventArgs
    {
        public ParameterDataSet DataSet { get; private set; }
        public bool IsDownload { get; private set; }

        public ParameterIORequestEventArgs(ParameterDataSet dataSet, bool isDownload)
        {
            DataSet = dataSet;
            IsDownload = isDownload;
        }
    }

    /// <summary>
    /// A numeric parameter; its unit may come from other (unit) parameters.
    /// </summary>
    public class ParameterNumber : Parameter
    {
        private readonly List<ParameterNumber> mUnitRefParams = new List<ParameterNumber>();

        public ParameterNumber(string id, string name, uint slotAddress, ParameterDataType dataType, Label label)
            : base(id, name, slotAddress, dataType, label)
        {
        }

        /// <summary>Parameters whose unit is this parameter's value.</summary>
        public List<ParameterNumber> UnitRefParams { get { return mUnitRefParams; } }

        /// <summary>Unit parameter of this parameter, if any.</summary>
        public Parameter UnitParameter { get; set; }

        /// <summary>Fixed unit text when there is no unit parameter.</summary>
        public Label Unit { get; set; }

        /// <summary>
        /// The unit: the enum text of the unit parameter's current value, else the fixed unit.
        /// </summary>
        public Label GetUnit(ParameterDataSet dataSet)
        {
            if (UnitParameter != null && UnitParameter.Enum != null)
            {
                ParameterValue value = dataSet.Read(UnitParameter);
                if (value != null && value.Value != null)
                    return UnitParameter.Enum[Convert.ToInt64(value.Value)];
            }
            return Unit;
        }
    }

    /// <summary>
    /// Entries of an enumerated parameter: key and text.
    /// </summary>
    public class ParameterEnum
    {
        private readonly SortedList<long, Label> mEntries = new SortedList<long, Label>();

        public void Add(long key, Label label)
        {
            mEntries[key] = label;
        }

        public Label this[long key]
        {
            get
            {
                Label label;
                return mEntries.TryGetValue(key, out label) ? label : null;
            }
        }

        /// <summary>Keys of the entries, in ascending order.</summary>
        public long[] GetAvailableKeys(ParameterDataSet dataSet)
        {
            long[] keys = new long[mEntries.Count];
            mEntries.Keys.CopyTo(keys, 0);
            return keys;
        }

        /// <summary>The key of the entry with this text, or null.</summary>
        public long? KeyOf(string text)
        {
            foreach (KeyValuePair<long, Label> entry in mEntries)
            {
                if (entry.Value.Text.Value == text)
                    return entry.Key;
            }
            return null;
        }
    }

    /// <summary>
    /// Visibility dependency of a parameter or group on another parameter's value, and the
    /// parameters that depend on this one.
    /// </summary>
    public class ParameterDependency
    {
        private readonly List<Parameter> mDependentParameters = new List<Parameter>();
        private readonly List<Parameter> mDependentEnumParameters = new List<Parameter>();

        /// <summary>The parameter this one depends on; null when there is no dependency.</summary>
        public Parameter DependencyOnParameter { get; set; }
        public DependencyType Type { get; set; }
        public object DependencyValue { get; set; }

        public List<Parameter> DependentParameters { get { return mDependentParameters; } }
        public List<Parameter> DependentEnumParameters { get { return mDependentEnumParameters; } }

        /// <summary>
        /// True when there is no dependency, or the other parameter's value compares as the type
        /// asks (equal, less, more ... than the dependency value).
        /// </summary>
        public bool CompareDependencyValue(ParameterDataSet dataSet)
        {
            if (DependencyOnParameter == null || dataSet == null)
                return true;
            ParameterValue value = dataSet.Read(DependencyOnParameter);
            if (value == null || value.Value == null)
                return false;
            double actual = Convert.ToDouble(value.Value);
            double expected = Convert.ToDouble(DependencyValue);
            switch (Type)
            {
                case DependencyType.CE_EQUAL: return actual == expected;
                case DependencyType.CE_LESS: return actual < expected;
                case DependencyType.CE_MORE: return actual > expected;
                case DependencyType.CE_EXCLUSIVE_OR: return actual != expected;
                case DependencyType.CE_MORE_OR_EQUAL: return actual >= expected;
                case DependencyType.CE_LESS_OR_EQUAL: return actual <= expected;
            }
            return true;
        }
    }

    /// <summary>
    /// A group of parameters and nested groups, as shown by a tree node or list.
    /// </summary>
    public class ParameterGroup
    {
        public enum CallingDialog
        {
            ParameterDialog,
            OtherDialog
        }

        private readonly List<ParameterGroup> mGroups = new List<ParameterGroup>();
        private readonly List<Parameter> mParameters = new List<Parameter>();
        private readonly ParameterDependency mDependency = new ParameterDependency();

        public ParameterGroup(string name, Label identifier, Label label)
        {
            Name = name;
            Identifier = identifier;
            Label = label;
        }

        public string Name { get; private set; }
        public Label Identifier { get; private set; }
        public Label Label { get; private set; }
        public List<ParameterGroup> Groups { get { return mGroups; } }
        public List<Parameter> Parameters { get { return mParameters; } }
        public ParameterDependency Dependency { get { return mDependency; } }
        /// <summary>Rights needed to see the group; null shows it to everyone.</summary>
        public IAccessRights ViewRights { get; set; }
        /// <summary>Dialogs the group is shown in; null shows it in all.</summary>
        public CallingDialog? ShownIn { get; set; }

        public bool Visible(IAccessRights rights, CallingDialog dialog)
        {
            if (ShownIn.HasValue && ShownIn.Value != dialog)
                return false;
            if (ViewRights != null && rights != null && !rights.Check(ViewRights))
                return false;
            return true;
        }

        /// <summary>The parameters of the group and its nested groups.</summary>
        public IEnumerable<Parameter> AllParameters()
        {
            foreach (Parameter p in mParameters)
                yield return p;
            foreach (ParameterGroup g in mGroups)
                foreach (Parameter p in g.AllParameters())
                    yield return p;
        }
    }

    /// <summary>A root group shown as one tab of the parameter window.</summary>
    public class ParameterView
    {
        public ParameterView(ParameterGroup group)
        {
            Group = group;
            Visible = true;
        }

        public ParameterGroup Group { get; private set; }
        public bool Visible { get; set; }
    }

    /// <summary>The views of a device description, by name.</summary>
    public class ParameterViews
    {
        private readonly Dictionary<string, ParameterView> mView = new Dictionary<string, ParameterView>();

        public Dictionary<string, ParameterView> View { get { return mView; } }

        public void Add(ParameterView view)
        {
            mView[view.Group.Name] = view;
        }

        /// <summary>All parameters of all views, each once, in view order.</summary>
        public ArrayList AllParameters
        {
            get
            {
                ArrayList result = new ArrayList();
                foreach (ParameterView view in mView.Values)
                    foreach (Parameter p in view.Group.AllParameters())
                        if (!result.Contains(p))
                            result.Add(p);
                return result;
            }
        }
    }

    /// <summary>
    /// The device description of a DTM: its parameters, their views and the instance data set
    /// that holds the DTM's values.
    /// </summary>
    public class Manager
    {
        private readonly ParameterViews mViews = new ParameterViews();
        private readonly ParameterDataSet mInstanceDataSet = new ParameterDataSet(null, false);
        private readonly List<Parameter> mParameters = new List<Parameter>();

        public ParameterViews Views { get { return mViews; } }
        public ParameterDataSet InstanceDataSet { get { return mInstanceDataSet; } }
        public IList<Parameter> Parameters { get { return mParameters; } }

        /// <summary>Text put before parameter ids when they are shown; empty for none.</summary>
        public string DisplayIdPrefix { get; set; }

        /// <summary>Adds a parameter with its initial value to the instance data set.</summary>
        public void AddParameter(Parameter parameter, object value)
        {
            mParameters.Add(parameter);
            mInstanceDataSet.Add(parameter, value);
        }

        public Parameter GetParameter(string id)
        {
            return mParameters.Find(p => p.ID == id);
        }

        public Parameter GetParameter(uint slotAddress)
        {
            return mParameters.Find(p => p.SlotAddress == slotAddress);
        }

        /// <summary>Turns a parameter id into the id shown to the user.</summary>
        public void GetDisplayId(ref string id)
        {
            if (!string.IsNullOrEmpty(DisplayIdPrefix))
                id = DisplayIdPrefix + id;
        }
    }
}
