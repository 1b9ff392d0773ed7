// Stand-in for the parameter view control of a vendor's PW-IDL DTM (see StandInDTM.cs): one text
// box per parameter of the DTM it is given. LoadParameter fills them from the DTM's parameters,
// SaveParameter writes changed values back and tells the frame through the DTM's event sink.
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using PACTwareDTM;

namespace StandInDTM
{
    [ProgId("StandInDTM.DeviceView")]
    public class DeviceView : UserControl, PACTwareConfigDTM
    {
        private readonly TableLayoutPanel m_Table = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, AutoScroll = true };

        public DeviceView()
        {
            Controls.Add(m_Table);
            Size = new System.Drawing.Size(320, 200);
        }

        public PACTwareConfigDTM DTM { get; set; }
        public string typename { get; set; }
        public object dtmtype { get; set; }
        public int Language { get; set; }
        public PACTwareParameters Parameter { get; set; }
        public PACTwareConfigDTMs ChildDTMs { get; set; }
        public PACTwareConfigDTM ParentDTM { get; set; }

        /// <summary>The text box of each parameter, by parameter name.</summary>
        public TextBox Field(string name) { return (TextBox)m_Table.Controls[name]; }

        public void LoadParameter()
        {
            m_Table.Controls.Clear();
            foreach (PACTwareParameter p in Parameter)
            {
                m_Table.Controls.Add(new Label { Text = p.name, AutoSize = true });
                m_Table.Controls.Add(new TextBox { Name = p.name, Text = Convert.ToString(p.value) });
            }
        }

        public void SaveParameter()
        {
            bool changed = false;
            foreach (PACTwareParameter p in Parameter)
            {
                TextBox box = Field(p.name);
                if (box == null || box.Text == Convert.ToString(p.value)) continue;
                p.value = p.value == null ? box.Text : Convert.ChangeType(box.Text, p.value.GetType());
                changed = true;
            }
            if (changed && DTM != null && DTM.DTMEvent != null) DTM.DTMEvent.Change(DTM);
        }

        public event __PACTwareConfigDTM_ConnectRequestEventHandler ConnectRequest;
        public event __PACTwareConfigDTM_ProtocollEventHandler Protocoll;
        public event __PACTwareConfigDTM_BusyEventHandler Busy;
        public event __PACTwareConfigDTM_ChangeEventHandler Change;

        // A view is not a DTM: the rest of the DTM interface is not served.
        public PACTwareEvent DTMEvent { get { return null; } set { } }
        public bool Connected { get { return DTM != null && DTM.Connected; } }
        public string Caption { get { return Text; } }
        public string Vendor { get { return ""; } }
        public string Description { get { return ""; } }
        string _PACTwareConfigDTM.Name { get { return Name; } }
        public PACTwareConfigDTM AddChild(string Class, string typename, ref PACTwareParameters pars) { throw new NotSupportedException(); }
        public string DTMTypeClass(object dtmtype) { throw new NotSupportedException(); }
        public PACTwareContextMenue QueryContextMenue(object dtmtype) { throw new NotSupportedException(); }
        public bool RemoveChild(PACTwareConfigDTM dtm) { throw new NotSupportedException(); }
        public bool Connect(PACTwareConfigDTM ctrl) { throw new NotSupportedException(); }
        public bool Create(PACTwareConfigDTM parent) { throw new NotSupportedException(); }
        public bool DisConnect(PACTwareConfigDTM ctrl) { throw new NotSupportedException(); }
        public object Escape(PACTwareConfigDTM ctrl, string action, object data) { throw new NotSupportedException(); }
        void _PACTwareConfigDTM.Refresh() { Refresh(); }
        public stdole.StdPicture LoadResPicture(int id, short format) { throw new NotSupportedException(); }
        public string LoadResString(int id) { throw new NotSupportedException(); }
        public void SetDefaultParameters() { throw new NotSupportedException(); }
        public void UploadParameter(PACTwareConfigDTM ctrl, PACTwareParameters pars) { throw new NotSupportedException(); }
        public void DownloadParameter(PACTwareConfigDTM ctrl, PACTwareParameters pars) { throw new NotSupportedException(); }
        public int AsyncDownloadParameter(PACTwareConfigDTM ctrl, PACTwareParameters par) { throw new NotSupportedException(); }
        public int AsyncUploadParameter(PACTwareConfigDTM ctrl, PACTwareParameters par) { throw new NotSupportedException(); }
        public void AsyncCallback(PACTwareConfigDTM ctrl, int id, PACTwareParameters par) { throw new NotSupportedException(); }
        public void AsyncAbort(PACTwareConfigDTM ctrl, int id) { throw new NotSupportedException(); }
        public bool ValidateChildParameter(PACTwareConfigDTM child, PACTwareParameter par) { throw new NotSupportedException(); }
        public void Analyse() { throw new NotSupportedException(); }
        public void PrintParameter(int hdc) { throw new NotSupportedException(); }
    }
}
