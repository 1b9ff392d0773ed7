/*
 * Shows the project's nodes in a grid that works either as a tree, below a fixed host row, or as a
 * flat sortable table, and keeps the rows in step with events from the project, its nodes,
 * transactions and the kernel. IPACTwareControl_Initialise registers the event sinks, restores
 * column layout and sort order from the registry and builds the rows through FillProjectview;
 * IPACTwareControl_Unload removes the sinks and writes the layout back. Each row keeps its node id
 * in the hidden NODEID column, and the event handlers find the row to update by a linear search on
 * it, while hidden numeric *SORT columns let the image columns and the address sort. Handlers
 * called off the UI thread hand their work to it with BeginInvoke, and add, remove, icon and
 * visibility events arriving inside a transaction are skipped, because the last OnTransactionEnd
 * rebuilds every row. Mouse, key and drag handlers turn renames, deletes, clipboard keys and drops
 * into calls on the project.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Text.RegularExpressions;
using PWUtil3;
using PWCommon;

namespace PWPROJECT3
{
	/// <summary> 
	/// Summary description for ctrlProjectView.
	/// </summary>
	public partial class ctrlProjectView : ctrlPWBase, PWID.IPACTwareProjectEvents, PWID.IPACTwareProjectNodeEvents, PWID.IPACTwareTransactionEvents, PWID.IPACTwareKernelEvents, PWID.IPACTwareActionEvents, PWID.IPACTwareProjectNodeEvents3
	{
		private System.ComponentModel.IContainer components;


        // *** control member ***
        private System.Windows.Forms.TextBox txtEditor;
        /// <summary>
        /// Shared tooltip whose text gridData_MouseMove switches between the header tooltips and
        /// the caption of the hovered node row.
        /// </summary>
        private System.Windows.Forms.ToolTip ToolTip;
        /// <summary>
        /// Strip of 16x16 images addressed by the CIMG_ constants; UpdateRowIcon appends a node
        /// icon only for a moment, so these indexes stay valid.
        /// </summary>
        private System.Windows.Forms.ImageList imglstData;
        private C1.Win.C1FlexGrid.C1FlexGrid gridData;

        // *** member ***
        private PWID.IPACTwareWindow m_PWWindow = null;
        /// <summary>
        /// Sink handed to Initialise; Unload calls its OnUnload first and then drops it.
        /// </summary>
        private PWID.IPACTwareControlEvents m_PWEvent = null;
        /// <summary>
        /// Owning add-in, giving access to the business object (PWBO), the UI kernel and the main
        /// language; null again after Unload.
        /// </summary>
        private clsAddin m_Source = null;
        private PWUtil3.clsControlLanguageHelper m_Language = null;
        /// <summary>
        /// Caption of the host row; SetLanguage replaces it with the localized text before the
        /// first fill.
        /// </summary>
        private string m_HostPcStr = "##HOST PC##";
        /// <summary>
        /// One entry per data column, indexed by the CCOL_ID_ constants; its length of 8 also
        /// bounds the SetLanguage loop and the items of the header menu.
        /// </summary>
        private string[] m_HeaderToolTip = new string[8];
        /// <summary>
        /// True while FillProjectview rebuilds the rows, so the selection moves that removing and
        /// inserting rows cause in gridData_RowColChange are not passed on as kernel selections.
        /// </summary>
        private bool m_ChangeBlocked = false;
        /// <summary>
        /// Depth of open transactions, raised by OnTransactionStart and lowered by
        /// OnTransactionEnd; while it is above zero, add, remove, icon and visibility events are
        /// ignored.
        /// </summary>
        private int m_TransactionCount = 0;
        /// <summary>
        /// Set when a new or opened project is reported during a transaction, so the rebuild at the
        /// end of the transaction also registers the sinks on the new nodes.
        /// </summary>
        private bool m_RefreshCallbacks = false;
        /// <summary>
        /// False shows a tree with the host row at row 1; true shows a flat list without that row.
        /// </summary>
        private bool m_TableView = false;
        private string m_TableViewStr;
        private string m_TreeViewStr;
        /// <summary>
        /// Column names and widths captured in Initialise before the registry layout is applied, so
        /// they hold the designer order and widths.
        /// </summary>
        private string[] m_ColName;
        private int[] m_ColDefSize;
        /// <summary>
        /// Button of the last MouseDown; a double click opens the edit form only when it was the
        /// left button.
        /// </summary>
        private MouseButtons m_LastMouseButton = 0;
        /// <summary>
        /// Row of the previous BeforeMouseDown; a second left click on the same row arms the
        /// delayed rename.
        /// </summary>
        private int m_LastClickedRow = 0;
        /// <summary>
        /// Area around a left press on a row; moving outside it with the left button held starts a
        /// drag, and Rectangle.Empty means no drag can start.
        /// </summary>
        private Rectangle m_DragBox;
        /// <summary>
        /// Armed by a slow second click and cleared by double clicks, sorts, collapses, drags and
        /// row changes; StartEdit opens the editor only if it is still set when the timer fires.
        /// </summary>
        private bool m_StartRowEditor = false;
        /// <summary>
        /// One-shot timer running twice the double-click time, so a double click can clear
        /// m_StartRowEditor before the rename editor opens.
        /// </summary>
        private System.Timers.Timer m_EditTimer = null;
        /// <summary>
        /// Name of the visible column the user sorted by; saved in Unload and replaced by TAG in
        /// Initialise when nothing was read.
        /// </summary>
        private string m_SortColumnName = "";
        private C1.Win.C1FlexGrid.SortFlags m_SortOrder = C1.Win.C1FlexGrid.SortFlags.Ascending;
        /// <summary>
        /// Stored in the hidden TYPE column: EMPTYROOT marks the host row, PROJECTNODE a row whose
        /// NODEID holds a node id.
        /// </summary>
        enum NODETYPE { EMPTYROOT, PROJECTNODE }

        // *** flags ***
        private bool[] m_UserFlags = new bool[5];

        // col constants
        private const string CCOL_TAG = "TAG";
        /// <summary>
        /// Column names as set by the Name entries of the designer ColumnInfo; the *SORT columns
        /// are hidden and only hold sort keys.
        /// </summary>
        private const string CCOL_DATACHANGED = "DATACHANGED";
        private const string CCOL_DEVICECHANGED = "DEVICECHANGED";
        private const string CCOL_CONNECTED = "CONNECTED";
        private const string CCOL_CHANNEL = "CHANNEL";
        private const string CCOL_ADDRESS = "ADDRESS";
        private const string CCOL_DEVICEDTM = "DEVICEDTM";
        private const string CCOL_DEVICE = "DEVICE";
        private const string CCOL_TYPE = "TYPE";
        private const string CCOL_NODEID = "NODEID";
        private const string CCOL_DATACHANGEDSORT = "DATACHANGEDSORT";
        private const string CCOL_DEVICECHANGEDSORT = "DEVICECHANGEDSORT";
        private const string CCOL_CONNECTEDSORT = "CONNECTEDSORT";
        private const string CCOL_ADDRESSSORT = "ADDRESSSORT";

        // constants 
        private const int CCOL_ID_TAG = 0;
        /// <summary>
        /// Designer positions of the eight data columns, also used as indexes into m_HeaderToolTip
        /// and as header menu item indexes; GetColnameFromIndex maps them back to names.
        /// </summary>
        private const int CCOL_ID_DATACHANGED = 1;
        private const int CCOL_ID_DEVICECHANGED = 2;
        private const int CCOL_ID_CONNECTED = 3;
        private const int CCOL_ID_CHANNEL = 4;
        private const int CCOL_ID_ADDRESS = 5;
        private const int CCOL_ID_DEVICEDTM = 6;
        private const int CCOL_ID_DEVICE = 7;

        // style constants
        private const string CSTYLE_OFFLINE = "NORMAL";
        /// <summary>
        /// The offline and normal constants name the same style; ONLINE and ONLINEHIGHLIGHT are
        /// defined in the designer StyleInfo.
        /// </summary>
        private const string CSTYLE_NORMAL = "NORMAL";
        private const string CSTYLE_ONLINE = "ONLINE";
        private const string CSTYLE_ONLINEHIGHLIGHT = "ONLINEHIGHLIGHT";

        // image constants
        private const int CIMG_ROOTNODE = 0;
        /// <summary>
        /// Indexes into the imglstData strip.
        /// </summary>
        private const int CIMG_DATACHANGED = 1;
        private const int CIMG_DEVICECHANGED = 2;
        private const int CIMG_CONNECT = 3;
        private const int CIMG_EMPTY = 4;
        private const int CIMG_CONNECTED = 5;
        private const int CIMG_NOTCONNECTED = 6;
        private const int CIMG_CHANGED = 7;
        private const int CIMG_COMMUNICATION = 8;
        private const int CIMG_GATEWAY = 9;
        private const int CIMG_DEVICE = 10;
        private const int CIMG_UNKNOWN = 11;
        private const int CIMG_CONNECTEDONLINE = 12;

        /// <summary>
        /// Maps a visible column index to the index of the hidden column that holds its sort key,
        /// since the image columns show only pictures and the address is text. In designer order,
        /// CONNECTED (3) maps to CONNECTEDSORT (10), which holds 3 for online, 2 for connected
        /// offline, 1 for no connection and 0 otherwise; any other column is returned unchanged.
        /// </summary>
        private int GetSortColumn(int col)
        {
            switch (((C1.Win.C1FlexGrid.Column)gridData.Cols[col]).Name)
            {
                case CCOL_DATACHANGED:
                    col = ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DATACHANGEDSORT]).Index;
                    break;
                case CCOL_CONNECTED:
                    col = ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_CONNECTEDSORT]).Index;
                    break;
                case CCOL_DEVICECHANGED:
                    col = ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DEVICECHANGEDSORT]).Index;
                    break;
                case CCOL_ADDRESS:
                    col = ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_ADDRESSSORT]).Index;
                    break;
            }


            return col;
        }

        /// <summary>
        /// Inverse of the CCOL_ID_ constants; any index outside 0 to 7 gives "", which
        /// mnHeaderColumn_Click treats as no column.
        /// </summary>
        private string GetColnameFromIndex(int index)
        {
            string str = "";

            switch (index)
            {
                case CCOL_ID_TAG:
                    str = CCOL_TAG;
                    break;
                case CCOL_ID_CHANNEL:
                    str = CCOL_CHANNEL;
                    break;
                case CCOL_ID_ADDRESS:
                    str = CCOL_ADDRESS;
                    break;
                case CCOL_ID_DEVICEDTM:
                    str = CCOL_DEVICEDTM;
                    break;
                case CCOL_ID_DATACHANGED:
                    str = CCOL_DATACHANGED;
                    break;
                case CCOL_ID_CONNECTED:
                    str = CCOL_CONNECTED;
                    break;
                case CCOL_ID_DEVICECHANGED:
                    str = CCOL_DEVICECHANGED;
                    break;
                case CCOL_ID_DEVICE:
                    str = CCOL_DEVICE;
                    break;
                default:
                    str = "";
                    break;
            }

            return str;
        }

        /// <summary>
        /// Runs on the UI thread through BeginInvoke from m_EditTimer_Elapsed; clearing the flag
        /// first opens the editor at most once per armed click.
        /// </summary>
        private void StartEdit()
        {
            if (m_StartRowEditor)
            {
                m_StartRowEditor = false;
                // The timer can fire after the grid is gone, so a disposed grid is left alone.
                if (!gridData.IsDisposed)
                    gridData.StartEditing();
            }
        }

        /// <summary>
        /// Deletes only when the role is maintenance or higher, a node is selected, its catalogue
        /// object supports the delete use case and the user confirms message 501, whose default
        /// button is the second one; the &amp;&amp; order shows the question only after the other
        /// checks pass.
        /// </summary>
        private void DeleteSelectedProjectNode()
        {
            PWID.IPACTwareProjectNode projnod = m_Source.PWBO.SelectedProjectNode;

            if (m_Source.PWBO.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_MAINTENANCE && projnod != null && projnod.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_DELETE) && modMessage.ShowMessage(m_Source.MainLanguage, m_Source.PWPOUiKernel, 501, PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO | PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION | PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2, projnod.Caption) == PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES)
            {
                // A node with a connection, online or offline, is refused with message 502 and
                // stays in the project.
                if (projnod.OnlineState == PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE || projnod.OnlineState == PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE)
                {
                    modMessage.ShowMessage(m_Source.MainLanguage, m_Source.PWPOUiKernel, 502, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, "");
                    return;
                }

                // The project removes the node under a fresh invoke id; the row disappears later
                // through OnRemoveProjectNode.
                m_Source.PWBO.Project().RemoveProjectNode(((PWID.IPACTwareDescriptor)projnod).id, clsGuid.GetGuid());
            }
        }

        /// <summary>
        /// Returns true only when the selected node was added to the clipboard, which lets Ctrl+X
        /// delete only after a successful copy.
        /// </summary>
        private bool CopySelectedProjectNodeToClipboard()
        {
            bool success = false;

            modDebug.TraceIn();
            if (m_Source.PWBO.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_MAINTENANCE)
            {
                PWID.IPACTwareProjectNode projnod = null;

                projnod = m_Source.PWBO.SelectedProjectNode;
                // The project root itself is never copied.
                if (projnod != null && projnod.Typ != PWID.PACTwareEnumProjectNodeTyp.ID_PROJECTROOT)
                    success = ((PWID.IPACTwareProjectInt)m_Source.PWBO.Clipboard()).AddProjectNode(projnod);

            }
            modDebug.TraceOut();

            return success;
        }

        /// <summary>
        /// Adds the row and makes the node the kernel's selection.
        /// </summary>
        private void AddProjectNode(PWID.IPACTwareProjectNode node)
        {
            AddRowData(node);
            m_Source.PWBO.SelectedProjectNode = node;
        }

        /// <summary>
        /// Row 0 is the header, so the search starts at 1; only the first row with the node id is
        /// removed.
        /// </summary>
        private void RemoveProjectNode(PWID.IPACTwareProjectNode node)
        {
            string id = ((PWID.IPACTwareDescriptor)node).id;
            int i;

            for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
            {
                if ((string)gridData[i, CCOL_NODEID] == id)
                {
                    ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Remove(i);
                    break;
                }
            }
        }

        /// <summary>
        /// Marks the row of node as selected; a null node gives the id "", which in tree view
        /// matches the host row, so clearing the kernel selection selects the host row.
        /// </summary>
        private void SelectProjectNode(PWID.IPACTwareProjectNode node)
        {
            if (!this.IsDisposed)
            {
                string id = "";
                int i;

                if (node != null)
                    id = ((PWID.IPACTwareDescriptor)node).id;
                // The table view uses per-row Selected flags, so earlier marks are cleared before
                // the new one is set.
                if (m_TableView)
                {
                    for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                    {
                        ((C1.Win.C1FlexGrid.Row)gridData.Rows[i]).Selected = false;
                    }
                }

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        // In the tree the row is selected through its node and scrolled into view,
                        // so collapsed parents do not hide it.
                        if (m_TableView)
                        {
                            ((C1.Win.C1FlexGrid.Row)gridData.Rows[i]).Selected = true;
                            break;
                        }
                        ((C1.Win.C1FlexGrid.C1FlexGridBase)gridData).Rows[i].Node.Select();
                        gridData.Rows[i].Node.EnsureVisible();
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Opens the edit form of the node in row through the UI kernel; the header row 0 and the
        /// host row do nothing.
        /// </summary>
        private void EditNode(int row)
        {
            PWID.IPACTwareProjectNode node = null;

            if (row > 0)
            {

                // AddRowData and AddEmptyRoot store a NODETYPE value in the TYPE column of every
                // row they create.
                NODETYPE nodetyp = (NODETYPE)gridData[row, CCOL_TYPE];

                switch (nodetyp)
                {
                    case NODETYPE.PROJECTNODE:
                        node = m_Source.PWBO.Project().GetProjectNode((string)gridData[row, CCOL_NODEID]);
                        if (node != null)
                        {
                            ((PWID.IPACTwareUIKernelAction)m_Source.PWPOUiKernel).DoProjectNodeAction(node, PWID.PACTwareEnumUserinterfaceType.PW_FRM_EDIT, "");
                        }
                        break;
                    default: 
                        return;
                }
            }
        }

        /// <summary>
        /// Decides whether a catalogue entry may go under parentnod. Without a parent (the host
        /// row), only entries that require no protocol are accepted; otherwise one protocol Id that
        /// the parent's catalogue object supports must equal one the entry requires. With supported
        /// {A, B} and required {B}, the match is found at j=2, i=1; an entry that requires nothing
        /// is refused under any parent.
        /// </summary>
        private bool IsValidParent(PWID.IPACTwareCatalogueNode catalognod, PWID.IPACTwareProjectNode parentnod)
        {
            bool valid = false;

            if (parentnod == null)
            {
                valid = (catalognod.RequiredProtocols.Count == 0);
            }
            else
            {
                PWID.IPACTwareProtocolCollection req;
                PWID.IPACTwareProtocolCollection sup;
                int i;
                int j;

                req = catalognod.RequiredProtocols;
                sup = parentnod.CatalogueObject.SupportedProtocols;

                // Both protocol collections are indexed from 1 to Count.
                for (j = 1; j <= sup.Count; j++)
                {
                    for (i = 1; i <= req.Count; i++)
                    {
                        if (sup.Item(j).Id == req.Item(i).Id)
                        {
                            valid = true;
                            break;
                        }
                    }
                    if (valid)
                        break;
                }
            }

            return valid;
        }

        /// <summary>
        /// Returns the tooltip of the data column called name, found by its designer position in
        /// m_ColName; names past the first eight or not found give "".
        /// </summary>
        private string GetHeaderTooltip(string name)
        {
            string tooltip = "";
            int i;

            for (i = 0; i < m_ColDefSize.Length; i++)
            {
                if (m_ColName[i] == name)
                {
                    if (i < m_HeaderToolTip.Length)
                        tooltip = m_HeaderToolTip[i];
                    break;
                }
            }

            return tooltip;
        }

        /// <summary>
        /// Returns the designer width of the data column called name, or 0 when the name is not
        /// among the first eight designer columns.
        /// </summary>
        private int GetDefColWidth(string name)
        {
            int width = 0;
            int i;

            for (i = 0; i < m_HeaderToolTip.Length; i++)
            {
                if (m_ColName[i] == name)
                {
                    width = m_ColDefSize[i];
                    break;
                }
            }

            return width;
        }

        /// <summary>
        /// Rebuilds every row from the project collection. In tree view the expanded state of each
        /// node is kept by id across the rebuild, the host row is added again, each visible node is
        /// inserted by AddRowData below its nearest visible ancestor, and child groups are sorted
        /// by the saved column. updatecallbacks also registers this control as a sink on each node,
        /// which only nodes new to the view need. The kernel selection is shown again at the end.
        /// </summary>
        private void FillProjectview(bool updatecallbacks)
        {
            Hashtable expkey;
            int i;
            int icol;
            PWID.IPACTwareProjectNode projnod;
            PWID.IPACTwareProjectNode projnod2;

            expkey = new Hashtable();

            icol = 0;
            // Returns before the cursor or m_ChangeBlocked are touched.
            if (gridData.Rows == null)
                return;

            this.Cursor = Cursors.WaitCursor;
            // Removing and inserting rows moves the grid selection; the flag keeps those moves out
            // of the kernel selection.
            m_ChangeBlocked = true;
            gridData.SuspendLayout();
            if (!m_TableView)
            {
                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count-1; i++)
                {
                    if ((NODETYPE)gridData[i, CCOL_TYPE] == NODETYPE.PROJECTNODE)
                    {
                        // Keyed by node id because row indexes change with the rebuild.
                        expkey.Add((string)gridData[i, CCOL_NODEID], gridData.Rows[i].Node.Expanded);
                    }
                }
            }

            //Remove all rows ecxept hostpc
            gridData.Rows.RemoveRange(1, ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count - 1);
            // RemoveRange leaves only the header row 0, so in tree view the host row returns as
            // row 1.
            if (!m_TableView)
                AddEmptyRoot();

            // The collection is indexed from 1; a node whose visible ancestor has no row yet is
            // placed directly under the host row.
            for (i = 1; i <= m_Source.PWBO.Project().Collection.Count; i++)
            {
				PWID.IPACTwareProjectNodeCollection cln = m_Source.PWBO.Project().Collection;
                projnod = (PWID.IPACTwareProjectNode)cln.Item(i);
                if (projnod != null)
                {
                    // Both the base and the extended node events are registered, the latter only
                    // for nodes that implement IPACTwareProjectNode3.
                    if (updatecallbacks)
                    {
                        projnod.AddEventSink((PWID.IPACTwareProjectNodeEvents)this);
                        if (projnod is PWID.IPACTwareProjectNode3)
                            ((PWID.IPACTwareProjectNode3)projnod).AddEventSink3((PWID.IPACTwareProjectNodeEvents3)this);
                    }
                    // Invisible nodes get sinks but no row; OnVisible adds the row when the node
                    // becomes visible.
                    if (projnod.Visible)
                        AddRowData(projnod);
                }
            }

            // m_SortColumnName must name a grid column; Initialise makes TAG the default.
            icol = GetSortColumn(((C1.Win.C1FlexGrid.Column)gridData.Cols[m_SortColumnName]).Index);
            if (!m_TableView)
            {
                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((NODETYPE)gridData[i, CCOL_TYPE] == NODETYPE.PROJECTNODE)
                    {
                        string key = (string)gridData[i, CCOL_NODEID];
                        if (expkey.ContainsKey(key))
                            gridData.Rows[i].Node.Expanded = ((bool)(expkey[key]));
                    }

                    // The first child row decides: only groups whose first child is a device node
                    // are sorted, other groups keep their insertion order.
                    if (gridData.Rows[i].Node.Children > 1)
                    {
                        projnod2 = m_Source.PWBO.Project().GetProjectNode((string)gridData[i+1, CCOL_NODEID]);
                        if (projnod2 != null && projnod2.Typ == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
                        {
                            gridData.Rows[i].Node.Sort(m_SortOrder, icol, icol);
                        }
                    }
                }
            }
            else
            {
                // The flat table is sorted as a whole by the sort-key column.
                gridData.Sort(m_SortOrder, icol, icol);
            }
            gridData.ResumeLayout(true);
            // Rows were recreated, so the kernel's selected node is marked again.
            SelectProjectNode(m_Source.PWBO.SelectedProjectNode);
            m_ChangeBlocked = false;
            Cursor = null;
        }

        /// <summary>
        /// Shows address text and stores its numeric sort key in ADDRESSSORT. Only all-digit text
        /// is converted: "12" gives 12, while "0x1A", "", null and a digit run too large for Int32
        /// (such as "99999999999") all give -1, so they sort before every numeric address in
        /// ascending order.
        /// </summary>
        private void UpdateProjectNodeAddress(int row, string address)
        {
            gridData[row, CCOL_ADDRESS] = address;

            if (address != null && address != "")
            {
                if (Regex.IsMatch(address, "^[0-9]+$"))
                {
                    try
                    {
                        gridData[row, CCOL_ADDRESSSORT] = Convert.ToInt32(address);
                    }
                    catch (ArgumentException)
                    {
                        gridData[row, CCOL_ADDRESSSORT] = -1;
                    }
                    catch (FormatException)
                    {
                        gridData[row, CCOL_ADDRESSSORT] = -1;
                    }
                    catch (OverflowException)
                    {
                        gridData[row, CCOL_ADDRESSSORT] = -1;
                    }
                }
                else
                {
                    gridData[row, CCOL_ADDRESSSORT] = -1;
                    return;
                }
            }
            else
            {
                gridData[row, CCOL_ADDRESSSORT] = -1;
            }
        }

        private void UpdateProjectNodeTagname(int row, string tagname)
        {
            gridData[row, CCOL_TAG] = tagname;
        }

        /// <summary>
        /// Writes both the tag and the device caption, so OnCaption refreshes both columns.
        /// </summary>
        private void UpdateProjectNodeCaption(int row, PWID.IPACTwareProjectNode projnode)
        {
            gridData[row, CCOL_TAG] = projnode.Tagname;
            gridData[row, CCOL_DEVICE] = projnode.Caption;
        }

        /// <summary>
        /// Persistent and transient modification both show the changed image with sort key 1; any
        /// other state clears the image and stores 0.
        /// </summary>
        private void UpdateProjectNodeChangeState(int row, PWID.IPACTwareProjectNode projnode)
        {
            PWID.PACTwareEnumNodeChangeState chgstate = projnode.ChangeState;
            switch (chgstate)
            {
                case PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED:
                case PWID.PACTwareEnumNodeChangeState.ID_PSTATE_TRANSIENTMODIFIED:
                    gridData.SetCellImage(row, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DATACHANGED]).Index, (System.Drawing.Image)imglstData.Images[CIMG_CHANGED]);
                    gridData[row, CCOL_DATACHANGEDSORT] = 1;
                    break;
                default:
                    gridData.SetCellImage(row, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DATACHANGED]).Index, null);
                    gridData[row, CCOL_DATACHANGEDSORT] = 0;
                    break;
            }
        }

        /// <summary>
        /// Only nodes implementing IPACTwareProjectNode3 report a device change state; changed
        /// gives key 1, unknown 2, and unchanged, any other value or another node type give no
        /// image and 0.
        /// </summary>
        private void UpdateProjectNodeDeviceChangeState(int row, PWID.IPACTwareProjectNode projnode)
        {
            if (projnode is PWID.IPACTwareProjectNode3)
            {
                switch (((PWID.IPACTwareProjectNode3)projnode).DeviceChangeState)
                {
                    case PWID.PACTwareEnumDeviceChangeState.ID_DSTATE_CHANGED:
                        gridData.SetCellImage(row, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DEVICECHANGED]).Index, (System.Drawing.Image)imglstData.Images[CIMG_CHANGED]);
                        gridData[row, CCOL_DEVICECHANGEDSORT] = 1;
                        break;
                    case PWID.PACTwareEnumDeviceChangeState.ID_DSTATE_UNKNOWN:
                        gridData.SetCellImage(row, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DEVICECHANGED]).Index, (System.Drawing.Image)imglstData.Images[CIMG_UNKNOWN]);
                        gridData[row, CCOL_DEVICECHANGEDSORT] = 2;
                        break;

                    case PWID.PACTwareEnumDeviceChangeState.ID_DSTATE_UNCHANGED:
                    default:
                        gridData.SetCellImage(row, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DEVICECHANGED]).Index, null);
                        gridData[row, CCOL_DEVICECHANGEDSORT] = 0;
                        break;
                }
            }
            else
            {
                gridData.SetCellImage(row, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DEVICECHANGED]).Index, null);
                gridData[row, CCOL_DEVICECHANGEDSORT] = 0;
            }

        }

        /// <summary>
        /// Sets the row font, the CONNECTED cell style and image, and a sort key: online gives the
        /// bold row, the highlighted cell and 3; connected offline the bold row, a normal cell and
        /// 2; no connection a normal row and 1; anything else no image and 0. A descending sort
        /// therefore puts online nodes first.
        /// </summary>
        private void UpdateProjectNodeConnectState(int row, PWID.IPACTwareProjectNode projnode)
        {
            int col = ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_CONNECTED]).Index;
            C1.Win.C1FlexGrid.CellRange cell = gridData.GetCellRange(row, col);
			C1.Win.C1FlexGrid.Row gridRow = gridData.Rows[row];
            switch (projnode.OnlineState)
            {
                case PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE:
					gridRow.Style = gridData.Styles[CSTYLE_ONLINE];
					cell.Style = gridData.Styles[CSTYLE_ONLINEHIGHLIGHT]; ;
					gridData.SetCellImage(row, col, (System.Drawing.Image)imglstData.Images[CIMG_CONNECTEDONLINE]);
                    gridData[row, CCOL_CONNECTEDSORT] = 3;
                    break;
                case PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE:
					gridRow.Style = gridData.Styles[CSTYLE_ONLINE];
					cell.Style = gridData.Styles[CSTYLE_NORMAL]; ;
					gridData.SetCellImage(row, col, (System.Drawing.Image)imglstData.Images[CIMG_CONNECTED]);
                    gridData[row, CCOL_CONNECTEDSORT] = 2;
                    break;
                case PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION:
					gridRow.Style = gridData.Styles[CSTYLE_NORMAL];
					cell.Style = gridData.Styles[CSTYLE_NORMAL]; ;
					gridData.SetCellImage(row, col, (System.Drawing.Image)imglstData.Images[CIMG_NOTCONNECTED]);
                    gridData[row, CCOL_CONNECTEDSORT] = 1;
                    break;
                default:
					gridRow.Style = gridData.Styles[CSTYLE_NORMAL];
					cell.Style = gridData.Styles[CSTYLE_NORMAL]; ;
					gridData.SetCellImage(row, col, null);
                    gridData[row, CCOL_CONNECTEDSORT] = 0;
                    break;
            }
        }

        /// <summary>
        /// Picks the image shown in the TAG and DEVICEDTM cells of row. When the catalogue object
        /// has an icon, the node's icon is used; otherwise the protocols decide: none required and
        /// none supported gives no image, none required but some supported the communication image,
        /// some required and none supported the device image, and both the gateway image. Without a
        /// catalogue object no image is set.
        /// </summary>
        private void UpdateRowIcon(int row, PWID.IPACTwareProjectNode node)
        {
            PWID.IPACTwareCatalogueNode catalog;
            System.Drawing.Image img = null;

            catalog = node.CatalogueObject;
            if (catalog != null)
            {
                if (catalog.Icon != null)
                {
                    // Adding and at once removing the last entry turns the icon into an Image
                    // while the list keeps its length and its CIMG_ indexes.
                    imglstData.Images.Add(node.Icon);
                    img = imglstData.Images[imglstData.Images.Count - 1];
                    imglstData.Images.RemoveAt(imglstData.Images.Count - 1);
                }
                else
                {
                    img = imglstData.Images[CIMG_GATEWAY];
                    if (catalog.RequiredProtocols.Count == 0)
                    {
                        if (catalog.SupportedProtocols.Count == 0)
                        {
                            img = null;
                        }
                        else
                        {
                            img = imglstData.Images[CIMG_COMMUNICATION];
                        }
                    }
                    else
                    {
                        if (catalog.SupportedProtocols.Count == 0)
                        {
                            img = imglstData.Images[CIMG_DEVICE];
                        }
                    }
                }
            }
            gridData.SetCellImage(row, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_TAG]).Index, (System.Drawing.Image)img);
            gridData.SetCellImage(row, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DEVICEDTM]).Index, (System.Drawing.Image)img);
        }

        /// <summary>
        /// Adds or removes the row of node according to its current Visible value.
        /// </summary>
        private void UpdateProjectNodeVisible(PWID.IPACTwareProjectNode node)
        {
            int row;
            int icol;
            string id;
            int i;

            this.Cursor = Cursors.WaitCursor;
            // When the node becomes visible in the tree, rows of its children that were placed
            // elsewhere are moved under the new row and its child group is sorted.
            if (node.Visible)
            {
                icol = 0;

                row = AddRowData(node);
                icol = GetSortColumn(((C1.Win.C1FlexGrid.Column)gridData.Cols[m_SortColumnName]).Index);
                if (!m_TableView)
                {
                    // newnod is captured before the inner loop, which reuses row as its counter.
                    C1.Win.C1FlexGrid.Node newnod = ((C1.Win.C1FlexGrid.C1FlexGridBase)gridData).Rows[row].Node;
                    C1.Win.C1FlexGrid.Node parnod = ((C1.Win.C1FlexGrid.C1FlexGridBase)gridData).Rows[row - 1].Node;
                    // Childs is indexed from 1; each child row found anywhere in the grid becomes
                    // a child of the new node.
                    for (i = 1; i <= node.Childs.Count; i++)
                    {
                        id = ((PWID.IPACTwareDescriptor)node.Childs.Item(i)).id;
                        for (row=1; row<((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; row++)
                        {
                            if ((string)gridData[row, CCOL_NODEID] == id)
                            {
                                gridData.Rows[row].Node.Move(C1.Win.C1FlexGrid.NodeMoveEnum.ChildOf, newnod);
                            }
                        }
                    }
                    // Besides the new node's own children, the node of the row just above the new
                    // row is re-sorted unless the new node is the project root.
                    newnod.Sort(m_SortOrder, icol, icol);
                    if (node.Typ != PWID.PACTwareEnumProjectNodeTyp.ID_PROJECTROOT)
                    {
                        parnod.Sort(m_SortOrder, icol, icol);
                    }
                }
            }
            else
            {
                // An invisible node only loses its row; its sinks stay registered.
                id = ((PWID.IPACTwareDescriptor)node).id;
                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Remove(i);
                        break;
                    }
                }
            }
            Cursor = null;
        }

        /// <summary>
        /// Inserts one row for node, fills every column and returns the new row index. In the tree
        /// the row goes after the last descendant of the nearest visible ancestor, one level
        /// deeper; without such an ancestor the host row (level -1) is the anchor, so the node
        /// lands at level 0. With rows 1 host (-1), 2 A (0), 3 B (1), 4 C (0), a child of A stops
        /// the scan at row 4 and is inserted there at level 1.
        /// </summary>
        private int AddRowData(PWID.IPACTwareProjectNode node)
        {
            C1.Win.C1FlexGrid.Row gridrow;
            string id = "";
            PWID.IPACTwareProjectNode parentnod = null;
            PWID.IPACTwareCatalogueNode catalog;
            int i;
            string tmp;
            int pos = 0;
            int row = 0;

            pos = 1;
            parentnod = null;
            // Only the first parent of each node is followed upward until a visible one is found
            // or the chain ends.
            if (node.Parents.Count > 0)
            {
                parentnod = node.Parents.Item(1) ;
				while (true)
				{
					if (parentnod.Visible)
						break;
					if (parentnod.Parents.Count > 0)
						parentnod = parentnod.Parents.Item(1);
					else
						parentnod = null;
					if (parentnod == null)
						break;
				}
            }

            // In the table the anchor is the header row 0, so a node without a visible ancestor is
            // inserted at row 1.
            if (m_TableView)
            {
                pos = 0;
            }
            else
            {
                pos = 1;
            }

            // When the ancestor has a row, that row becomes the anchor; otherwise pos stays 1 in
            // the tree or 0 in the table.
            if (parentnod != null)
            {
                id = ((PWID.IPACTwareDescriptor)parentnod).id;
                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        pos = i;
                        break;
                    }
                }
            }

            // row keeps the anchor and pos starts just below it.
            row = pos;
            pos++;
            if (!m_TableView)
            {
                for (; pos < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; pos++)
                {
                    // The first row not deeper than the anchor ends the anchor's subtree, so the
                    // new row goes in front of it.
                    if (gridData.Rows[pos].Node.Level <= gridData.Rows[row].Node.Level)
                        break;
                }
            }
            else
            {
                // In the table the anchor stays its row, so the new row goes straight after the
                // parent row; earlier row selections are cleared.
                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    ((C1.Win.C1FlexGrid.RowCol)gridData.Rows[i]).Selected = false;
                }
            }

            ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Insert(pos);
            gridrow = gridData.Rows[pos];
            if (!m_TableView)
            {
                // Rows become tree nodes one level below the anchor and start expanded.
                gridrow.IsNode = true;
                ((C1.Win.C1FlexGrid.C1FlexGridBase)gridData).Rows[pos].Node.Level = ((C1.Win.C1FlexGrid.C1FlexGridBase)gridData).Rows[row].Node.Level + 1;
                ((C1.Win.C1FlexGrid.C1FlexGridBase)gridData).Rows[pos].Node.Expanded = true;
            }
            id = ((PWID.IPACTwareDescriptor)node).id;
            gridData[pos, CCOL_NODEID] = id;

            tmp = "";
            // Device nodes show the caption of their first parent, visible or not, in CHANNEL;
            // other node types leave it empty.
            if (node.Typ == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
            {
                if (node.Parents != null && node.Parents.Count>0)
                {
                    tmp = node.Parents.Item(1).Caption;
                }
            }
            gridData[pos, CCOL_CHANNEL] = tmp;

            tmp = "";
            if (node is PWID.IPACTwareProjectNode3)
                tmp = ((PWID.IPACTwareProjectNode3)node).Address;
            // Nodes without IPACTwareProjectNode3 have no address and get "" with sort key -1.
            UpdateProjectNodeAddress(pos, tmp);

            tmp = "";
            catalog = node.CatalogueObject;
            if (catalog != null)
                tmp = catalog.Name;
            gridData[pos, CCOL_DEVICEDTM] = tmp;
			gridrow.Style = gridData.Styles[CSTYLE_NORMAL];
			// Only IPACTwareProjectNode3 nodes can be renamed, because gridData_ValidateEdit calls
			// their SetTagname.
			gridrow.AllowEditing = node is PWID.IPACTwareProjectNode3;
			gridData[pos, CCOL_TYPE] = NODETYPE.PROJECTNODE;


            // The remaining columns are filled by the same methods the node events call, so a
            // fresh row and an updated row look alike.
            UpdateProjectNodeCaption(pos, node);
            UpdateProjectNodeTagname(pos, node.Tagname);
            UpdateProjectNodeConnectState(pos, node);
            UpdateProjectNodeChangeState(pos, node);
            UpdateProjectNodeDeviceChangeState(pos, node);
            UpdateRowIcon(pos, node);
			// txtEditor is the editor whose text gridData_ValidateEdit reads for a rename.
			gridrow.Editor = txtEditor;

            return pos;
        }

        /// <summary>
        /// Reloads all texts from the language helper and does nothing before Initialise has
        /// created it.
        /// </summary>
        private void SetLanguage()
        {
			int i;
			string tooltip = "";
			string colname = "";

            if (m_Language == null)
                return ;

            m_Language.Update();

            // Localized strings are looked up by key with the English text as fallback.
            m_HostPcStr = m_Language.GetString("HostPc", "HOST PC");

            // Each pass sets an English default tooltip and the default header text; the three
            // image columns get an empty header text so only their header image shows.
            for (i=0; i<m_HeaderToolTip.Length; i++)
            {
                switch (i)
                {
                    case CCOL_ID_TAG:
                        m_HeaderToolTip[i] = "Device tag";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_TAG;
                        break;
                    case CCOL_ID_CHANNEL:
                        m_HeaderToolTip[i] = "Channel";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_CHANNEL;
                        break;
                    case CCOL_ID_ADDRESS:
                        m_HeaderToolTip[i] = "Address";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_ADDRESS;
                        break;
                    case CCOL_ID_DEVICEDTM:
                        m_HeaderToolTip[i] = "Device type (DTM)";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_DEVICEDTM;
                        break;
                    case CCOL_ID_DATACHANGED:
                        m_HeaderToolTip[i] = "Data changed in project";
                        tooltip = "";
                        colname = CCOL_DATACHANGED;
                        break;
                    case CCOL_ID_CONNECTED:
                        m_HeaderToolTip[i] = "Online state";
                        tooltip = "";
                        colname = CCOL_CONNECTED;
                        break;
                    case CCOL_ID_DEVICECHANGED:
                        m_HeaderToolTip[i] = "Data changed in device";
                        tooltip = "";
                        colname = CCOL_DEVICECHANGED;
                        break;
                    case CCOL_ID_DEVICE:
                        m_HeaderToolTip[i] = "Device";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_DEVICE;
                        break;
                    default:
                        colname = "";
                        break;
                }

                if (colname != "")
                {
                    // The key suffix is the CCOL_ID_ index, such as "HeaderTooltip3" and
                    // "gridData3" for the CONNECTED column.
                    m_HeaderToolTip[i] = m_Language.GetString("HeaderTooltip" + i.ToString(), m_HeaderToolTip[i]);
                    gridData[0, colname] = m_Language.GetString("gridData" + i.ToString(), tooltip);
                }
            }

			// Labels of the header menu item that switches between the two views.
			m_TableViewStr = m_Language.GetString("TableView", "&Tableview");
			m_TreeViewStr = m_Language.GetString("TreeView", "&Treeview");

            if (gridData.Rows.Count > 1)
                gridData[1, CCOL_TAG] = m_HostPcStr;

            // The window caption is set only after Initialise has stored the window.
            if (m_PWWindow != null)
                m_PWWindow.Caption = m_Language.GetString("ctrlProjectview","Project view new");
		}

		/// <summary>
		/// Appends the host row, which becomes row 1 only because the callers leave just the header
		/// row before calling.
		/// </summary>
		private void AddEmptyRoot()
		{
            int i;

            i = 1;

            gridData.Rows.Add();

            var dataRow = gridData.Rows[i];
            dataRow.IsNode = true;
            // Level -1 lets AddRowData place nodes without a visible ancestor at level 0 under
            // this row.
            dataRow.Node.Level = -1;

            // The empty id makes SelectProjectNode pick this row when the kernel selection is
            // null.
            gridData[i, CCOL_NODEID] = "";
            gridData[i, CCOL_TAG] = m_HostPcStr;
            gridData[i, CCOL_TYPE] = NODETYPE.EMPTYROOT;

            // Set off/onlineimage
            gridData.SetCellImage(i, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_TAG]).Index, (System.Drawing.Image)imglstData.Images[CIMG_ROOTNODE]);
            // The host row cannot be renamed.
            dataRow.AllowEditing = false;
        }

        /// <summary>
        /// Signatures used with BeginInvoke to run the matching methods on the UI thread.
        /// </summary>
        private delegate void RemoveProjectNodeDelegate(PWID.IPACTwareProjectNode node);
        private delegate void AddProjectNodeDelegate(PWID.IPACTwareProjectNode node);
        private delegate void SelectProjectNodeDelegate(PWID.IPACTwareProjectNode node);
        private delegate void FillProjectViewDelegate(bool updatecallbacks);
        private delegate void UpdateProjectNodeDelegate(PWID.IPACTwareProjectNode node);
        private delegate void UpdateRowDataDelegate(int row, PWID.IPACTwareProjectNode node);
        private delegate void EditNodeDelegate(int row);
        private delegate void StartEditDelegate();

        /// <summary>
        /// ctrlProjectView
        /// </summary>
        public ctrlProjectView()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			try
			{
                // The fonts are switched to Tahoma at the designer size, with bold for the online
                // styles; any failure keeps the designer fonts.
                gridData.Styles["NORMAL"].Font = new Font("Tahoma", gridData.Styles["NORMAL"].Font.Size);
                gridData.Styles[CSTYLE_ONLINE].Font = new Font(gridData.Styles["NORMAL"].Font, FontStyle.Bold);
                gridData.Styles[CSTYLE_ONLINEHIGHLIGHT].Font = new Font(gridData.Styles["NORMAL"].Font, FontStyle.Bold);
            }
            catch
            {
            }

            m_EditTimer = new System.Timers.Timer();
            // Twice the system double-click time; AutoReset false makes each Start fire once.
            m_EditTimer.Interval = 2 * SystemInformation.DoubleClickTime;
            m_EditTimer.AutoReset = false;
            // The Elapsed handler runs on a thread-pool thread, which is why it uses BeginInvoke.
            m_EditTimer.Elapsed += new System.Timers.ElapsedEventHandler(m_EditTimer_Elapsed);
        }

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// The timer is disposed only on explicit disposal; the fields are cleared in both
			// cases.
			if (disposing)
			{
				if (components != null) 
				{
					components.Dispose();
				}
				m_EditTimer.Dispose();
			}
			m_Language = null;
            m_EditTimer = null;
            base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ctrlProjectView));
			this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
			this.imglstData = new System.Windows.Forms.ImageList(this.components);
			this.gridData = new C1.Win.C1FlexGrid.C1FlexGrid();
			this.txtEditor = new System.Windows.Forms.TextBox();
			((System.ComponentModel.ISupportInitialize) (this.gridData)).BeginInit();
			this.SuspendLayout();
			// 
			// imglstData
			// 
			this.imglstData.ImageSize = new System.Drawing.Size(16, 16);
			this.imglstData.Images.AddStrip(new System.Drawing.Bitmap(208, 16));
			this.imglstData.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// gridData
			// 
			this.gridData.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.Both;
			this.gridData.ColumnInfo = "15,0,0,0,0,75,Columns:0{Width:105;Name:\"TAG\";Caption:\"Process tag\";AllowDragging" +
			":False;}\t1{Width:22;Name:\"DATACHANGED\";AllowResizing:False;AllowEditing:False;Te" +
			"xtAlign:LeftCenter;TextAlignFixed:LeftCenter;}\t2{Width:22;Name:\"DEVICECHANGED\";A" +
			"llowResizing:False;AllowEditing:False;TextAlign:LeftCenter;TextAlignFixed:LeftCen" +
			"ter;}\t3{Width:22;Name:\"CONNECTED\";AllowResizing:False;AllowEditing:False;TextAli" +
			"gn:LeftCenter;TextAlignFixed:LeftCenter;}\t4{Width:79;Name:\"CHANNEL\";Caption:\"Cha" +
			"nnel\";AllowEditing:False;}\t5{Width:50;Name:\"ADDRESS\";Caption:\"Address\";AllowEdi" +
			"ting:False;}\t6{Name:\"DEVICEDTM\";Caption:\"Device type (DTM)\";AllowEditing:False;}" +
			"\t7{Width:77;Name:\"DEVICE\";Caption:\"Device\";AllowEditing:False;}\t8{Name:\"DATACHAN" +
			"GEDSORT\";Visible:False;}\t9{Name:\"DEVICECHANGEDSORT\";Visible:False;}\t10{Name:\"CONNE" +
			"CTEDSORT\";Visible:False;}\t11{Name:\"TYPE\";Visible:False;}\t12{Name:\"NODEID\";Visible:F" +
			"alse;}\t13{Name:\"PROJNODEID\";Visible:False;}\t14{Name:\"ADDRESSSORT\";Visible:False;Dat" +
			"aType:System.Int32;TextAlign:RightCenter;}\t";
			this.gridData.Dock = System.Windows.Forms.DockStyle.Fill;
			this.gridData.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
			this.gridData.ExtendLastCol = true;
			this.gridData.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
			this.gridData.Location = new System.Drawing.Point(0, 0);
			this.gridData.Name = "gridData";
			this.gridData.Rows.Count = 1;
			this.gridData.Rows.DefaultSize = 17;
			this.gridData.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
			this.gridData.Size = new System.Drawing.Size(446, 232);
			this.gridData.StyleInfo = "Normal{Font:Microsoft Sans Serif, 8.25pt;}\tAlternate{}\tFixed{BackColor:Control;ForeColor:ControlText;Border:Flat,1,ControlDark,Both;}" +
			"\tHighlight{BackColor:Highlight;ForeColor:HighlightText;}\tFocus{}\tEditor{}\tSearch{BackColor:Highlight;ForeColor:HighlightText;}" +
			"\tFrozen{BackColor:Window;}\tNewRow{}\tEmptyArea{BackColor:AppWorkspace;Border:Flat,1,ControlDarkDark,Both;}" +
			"\tGrandTotal{BackColor:Black;ForeColor:White;}\tSubtotal0{BackColor:ControlDarkDark;ForeColor:White;}" +
			"\tSubtotal1{BackColor:ControlDarkDark;ForeColor:White;}\tSubtotal2{BackColor:ControlDarkDark;ForeColor:White;}" +
			"\tSubtotal3{BackColor:ControlDarkDark;ForeColor:White;}\tSubtotal4{BackColor:ControlDarkDark;ForeColor:White;}" +
			"\tSubtotal5{BackColor:ControlDarkDark;ForeColor:White;}\tONLINEHIGHLIGHT{BackColor:128, 255, 128;}" +
			"\tSELECTED{BackColor:Info;}\tONLINE{Font:Microsoft Sans Serif, 8.25pt, style=Bold;}\t";
			this.gridData.TabIndex = 2;
			this.gridData.Tree.Column = 0;
			this.gridData.Tree.LineColor = System.Drawing.Color.FromArgb(((System.Byte)(128)), ((System.Byte)(128)), ((System.Byte)(128)));
			this.gridData.Tree.NodeImageCollapsed = new System.Drawing.Bitmap(9, 9);
			this.gridData.Tree.NodeImageExpanded = new System.Drawing.Bitmap(9, 9);
			this.gridData.Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.SimpleLeaf;
			this.gridData.MouseDown += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseDown);
			this.gridData.ValidateEdit += new C1.Win.C1FlexGrid.ValidateEditEventHandler(this.gridData_ValidateEdit);
			this.gridData.DragDrop += new System.Windows.Forms.DragEventHandler(this.gridData_DragDrop);
			this.gridData.MouseMove += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseMove);
			this.gridData.DragOver += new System.Windows.Forms.DragEventHandler(this.gridData_DragOver);
			this.gridData.MouseUp += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseUp);
			this.gridData.BeforeCollapse += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridData_BeforeCollapse);
			this.gridData.BeforeSort += new C1.Win.C1FlexGrid.SortColEventHandler(this.gridData_BeforeSort);
			this.gridData.BeforeDoubleClick += new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.gridData_BeforeDoubleClick);
			this.gridData.BeforeMouseDown += new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.gridData_BeforeMouseDown);
			this.gridData.RowColChange += new System.EventHandler(this.gridData_RowColChange);
			this.gridData.KeyDown += new System.Windows.Forms.KeyEventHandler(this.gridData_KeyDown);
			// 
			// txtEditor
			// 
			this.txtEditor.Location = new System.Drawing.Point(173, 106);
			this.txtEditor.Name = "txtEditor";
			this.txtEditor.TabIndex = 4;
			this.txtEditor.Text = "";
			this.txtEditor.Visible = false;
			// 
			// ctrlProjectView
			// 
			this.Controls.Add(this.txtEditor);
			this.Controls.Add(this.gridData);
			this.Name = "ctrlProjectView";
			this.Size = new System.Drawing.Size(446, 232);
			((System.ComponentModel.ISupportInitialize) (this.gridData)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion Component Designer generated code

        #region IPACTwareDescriptor

        /// <summary>
        /// Fixed identifier of this control.
        /// </summary>
        public override string IPACTwareDescriptor_id
		{
			get 
			{
			    return "{938C697A-8182-452e-9B52-FCC9D404F7F1}";
            }
		}

		#endregion IPACTwareDescriptor

		#region IPACTwareInfomation

		public override System.Drawing.Icon IPACTwareInfomation_Icon
		{
			get 
			{
                // Loads the icon embedded next to this type; every get creates a new Icon.
                return new Icon(this.GetType(), "PWPLANT.ICO");
			}
		}

		#endregion IPACTwareInfomation


		#region IPACTwareControl

		/// <summary>
        /// Initialisation 
        /// </summary>
        /// <param name="srcobj"></param>
        /// <returns></returns>
        public override bool IPACTwareControl_Initialise(PWID.IPACTwareControlEvents eventsink, PWID.IPACTwareDescriptor srcobj, PWID.PACTwareEnumUserinterfaceType typ, string typinfo)
		{
            // Order matters: the sinks and the add-in are stored first, then column defaults are
            // captured before the registry layout is applied, the sort is restored, role flags are
            // set, texts are loaded, the rows are built with node sinks registered, and the
            // business object sink is added last.
            bool success = false;

            modDebug.TraceIn();

            base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);
            m_PWEvent = eventsink;
            // The sink object must also implement IPACTwareWindow, and srcobj must be a clsAddin;
            // otherwise the casts throw.
            m_PWWindow = (PWID.IPACTwareWindow)eventsink;
            m_Source = (clsAddin)srcobj;
            m_Language = new PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, this, null);

            // The add-in records this window's id; Unload clears it again.
            m_Source.ProjectViewWndId = ((PWID.IPACTwareDescriptor)m_PWWindow).id;
            m_Source.PWBO.Project().AddEventSink((PWID.IPACTwareProjectEvents)this);
            ((PWID.IPACTwareAction)m_Source.PWBO).AddEventSink((PWID.IPACTwareActionEvents)this);
            C1.Win.C1FlexGrid.CellStyle normal = gridData.Styles.Normal;

            normal.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter;
            normal.WordWrap = false;

            // The header cells of the three image columns show an image instead of text.
            gridData.SetCellImage(0, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_CONNECTED]).Index, (System.Drawing.Image)imglstData.Images[CIMG_CONNECT]);
            gridData.SetCellImage(0, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DATACHANGED]).Index, (System.Drawing.Image)imglstData.Images[CIMG_DATACHANGED]);
            gridData.SetCellImage(0, ((C1.Win.C1FlexGrid.Column)gridData.Cols[CCOL_DEVICECHANGED]).Index, (System.Drawing.Image)imglstData.Images[CIMG_DEVICECHANGED]);


            int i;
            int pos;
            C1.Win.C1FlexGrid.Column ncol = null;
            string width;
            string name;
            string savewidth;
            string savevisible;
            int colwidth = 0;
            int visible = 0;
            string src = "";
            string rest;

            // Designer names and widths are captured before any saved layout changes them.
            m_ColName = new string[((C1.Win.C1FlexGrid.RowColCollection)gridData.Cols).Count];
            m_ColDefSize = new int[((C1.Win.C1FlexGrid.RowColCollection)gridData.Cols).Count];
            for (i=0; i<((C1.Win.C1FlexGrid.RowColCollection)gridData.Cols).Count; i++)
            {
                m_ColDefSize[i] = gridData.Cols[i].Width;
                m_ColName[i] = gridData.Cols[i].Name;
            }

            // The per-user layout is used only when its first name is TAG, the first designer
            // column; otherwise the machine-wide default is read.
            savewidth = (string)(PWUtil3.clsRegistry.GetRegValue(Registry.CurrentUser, "Software\\PACTware\\PACTware 3.5\\Settings", "{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColWidth", ""));
            if (savewidth != "")
            {
                rest = savewidth;
                // The first field is read from the copy rest, so savewidth keeps the whole string
                // for the loop below.
                name = PWUtil3.clsStringUtil.NextString(ref rest, "|", ref src, true);
                if (name != CCOL_TAG)
                    savewidth = "";
            }

            if (savewidth == "")
            {
                savewidth = (string)PWUtil3.clsRegistry.GetRegValue(Registry.LocalMachine, "Software\\PACTware\\PACTware 3.5\\PWADDIN", "{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColWidth", "");
            }
            
            // Reads "name|width|visible|" triples as Unload writes them, pos being the target
            // position. "TAG|105|1|" moves TAG to position 0 with width 105 and visible. A
            // non-numeric width, unknown name or visible value other than 0 or 1 stops the loop,
            // leaving the remaining columns as they are.
            pos = 0;
            while (savewidth != "")
            {
                ncol = null;

                name = PWUtil3.clsStringUtil.NextString(ref savewidth, "|", ref src, true);
                width = PWUtil3.clsStringUtil.NextString(ref savewidth, "|", ref src, true);
                savevisible = PWUtil3.clsStringUtil.NextString(ref savewidth, "|", ref src, true);

                if (width != "")
                {
                    try
                    {
                        colwidth = Convert.ToInt32(width, 10);
                    }
                    catch
                    {
                        width = "";
                    }
                    if (width != "")
                    {
                        gridData.Cols[pos].Width = colwidth;
                    }
                }
                if (width != "")
                {
                    if (gridData.Cols.IndexOf(name) < 0)
                        width = "";
                    else
                        ncol = gridData.Cols[name];
                }

                if (savevisible == "1")
                {
                    visible = 1;
                }
                else if (savevisible == "0")
                {
                    visible = 0;
                }
                else
                {
                    savevisible = "";
                }
                if (width != "" && ncol != null && savevisible != "")
                {
                    // Moving the named column to pos rebuilds the saved column order one position
                    // at a time.
                    ncol.Move(pos);
                    ncol.Width = colwidth;
                    ncol.Visible = (visible != 0);
                }
                else
                {
                    break;
                }
                pos = pos + 1;
                // No more triples are read once every column position has been filled.
                if (pos >= ((C1.Win.C1FlexGrid.RowColCollection)gridData.Cols).Count)
                {
                    break;
                }
            }

            // The sort is stored as "name;order", the order being the integer value of the sort
            // flags; per-user value first, machine-wide default second.
            savewidth = (string)(PWUtil3.clsRegistry.GetRegValue(Registry.CurrentUser, "Software\\PACTware\\PACTware 3.5\\Settings", "{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColSort", ""));
            if (savewidth == "")
            {
                savewidth = (string)PWUtil3.clsRegistry.GetRegValue(Registry.LocalMachine, "Software\\PACTware\\PACTware 3.5\\PWADDIN", "{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColSort", "");
            }
            if (savewidth != "")
            {
                try
                {
                    m_SortColumnName = PWUtil3.clsStringUtil.NextString(ref savewidth, ";", ref src, true);
                }
                catch
                {
                }
                try
                {
                    // Parse failures are ignored, keeping the current m_SortColumnName and
                    // ascending order.
                    m_SortOrder = (C1.Win.C1FlexGrid.SortFlags)Convert.ToInt32(PWUtil3.clsStringUtil.NextString(ref savewidth, ";", ref src, true), 10);
                }
                catch
                {
                }
            }
            
            // TAG is used when no sort column was read.
            if (m_SortColumnName == "")
                m_SortColumnName = CCOL_TAG;

            // The role is read once here; later role changes do not update these flags.
            m_UserFlags[0] = (m_Source.PWBO.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_OBSERVER);
            m_UserFlags[1] = (m_Source.PWBO.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_OPERATOR);
            m_UserFlags[2] = (m_Source.PWBO.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_MAINTENANCE);
            m_UserFlags[3] = (m_Source.PWBO.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_PLANNINGENGINEER);
            m_UserFlags[4] = (m_Source.PWBO.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_ADMINISTRATOR);

            SetLanguage();
            FillProjectview(true);
            m_Source.PWBO.AddEventSink(this);

            success = true;

            modDebug.TraceOut();
            return success;
        }

        /// <summary>
        /// Reports the unload, removes every sink registered by Initialise and FillProjectview,
        /// including those on invisible nodes, saves the column layout and sort to the per-user
        /// registry key, and then drops the references.
        /// </summary>
        public override bool IPACTwareControl_Unload()
        {
            bool success = false;

            modDebug.TraceIn();

            if (m_PWEvent != null)
                m_PWEvent.OnUnload();

            if (m_Source != null)
            {
                string saveinfo;
                int i;

                // Each step checks for null, so Unload also works when Initialise did not run to
                // the end.
                m_Source.ProjectViewWndId = "";
                if (m_Source.PWBO != null)
                {
                    ((PWID.IPACTwareAction)m_Source.PWBO).RemoveEventSink(this);

                    m_Source.PWBO.RemoveEventSink(this);
                    if (m_Source.PWBO.Project() != null)
                    {
                        m_Source.PWBO.Project().RemoveEventSink(this);
                        // Every node in the collection had its sinks added during the fill,
                        // whether visible or not, so all of them are cleared.
                        for (i = 1; i <= m_Source.PWBO.Project().Collection.Count; i++)
                        {
                            PWID.IPACTwareProjectNode projnod = m_Source.PWBO.Project().Collection.Item(i);
                            if (projnod != null)
                            {
                                projnod.RemoveEventSink(this);
                                if (projnod is PWID.IPACTwareProjectNode3)
                                    ((PWID.IPACTwareProjectNode3)projnod).RemoveEventSink3(this);
                            }
                        }
                    }
                }

                saveinfo = "";
                for (i = 0; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Cols).Count; i++)
                {
                    // One triple per column in current order, hidden helper columns included; TAG
                    // at width 105 and visible gives "TAG|105|1|".
                    saveinfo = saveinfo + gridData.Cols[i].Name + "|" + gridData.Cols[i].Width + "|" + (gridData.Cols[i].Visible ? "1" : "0") + "|";
                }
                PWUtil3.clsRegistry.SetRegValue(Registry.CurrentUser, "Software\\PACTware\\PACTware 3.5\\Settings", "{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColWidth", saveinfo);

                saveinfo = m_SortColumnName + ";" + ((int)m_SortOrder).ToString();
                PWUtil3.clsRegistry.SetRegValue(Registry.CurrentUser, "Software\\PACTware\\PACTware 3.5\\Settings", "{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColSort", saveinfo);
            }

            m_PWEvent = null;
            m_PWWindow = null ;
            m_Source = null;
            success = true;

            modDebug.TraceOut();

            return success;
        }

        public override int IPACTwareControl_Language
        {
			set
			{ 
				modDebug.TraceIn();
				// The setter passes the new LCID to the add-in language and reloads the texts; the
				// getter prefers the add-in's selected LCID over the base value.
				base.IPACTwareControl_Language = value;
                if (m_Source != null && m_Source.MainLanguage != null)
                    m_Source.MainLanguage.SetLanguageLcid(value, false);
                SetLanguage();
                modDebug.TraceOut();
			}
			get 
			{
                if (m_Source != null && m_Source.MainLanguage != null)
                    return m_Source.MainLanguage.SelectedLCID;
				return base.IPACTwareControl_Language;
			}
		}

		#endregion IPACTwareControl

		#region IPACTwareProject Events

        /// <summary>
        /// Unregisters from the removed node and removes its row if it had one; during a
        /// transaction nothing is done, since the closing rebuild reflects the removal.
        /// </summary>
        public void OnRemoveProjectNode(string refid, string id)
        {
            modDebug.TraceIn();
            if (!this.IsDisposed && m_TransactionCount <= 0)
            {
                PWID.IPACTwareProjectNode node;

                node = m_Source.PWBO.Project().GetProjectNode(id);
                if (node != null)
                {
                    node.RemoveEventSink(this);
                    if (node is PWID.IPACTwareProjectNode3)
                        ((PWID.IPACTwareProjectNode3)node).RemoveEventSink3(this);
                    // Invisible nodes have no row to remove.
                    if (node.Visible)
                    {
                        // The grid may only be changed on the UI thread; BeginInvoke queues the
                        // call without blocking the caller.
                        if (InvokeRequired)
                        {
                            RemoveProjectNodeDelegate d = new RemoveProjectNodeDelegate(RemoveProjectNode);
                            object[] o = new object[] { node };

                            BeginInvoke(d, o);
                        }
                        else
                        {
                            RemoveProjectNode(node);
                        }
                    }
                }
            }

            modDebug.TraceOut();
        }

        /// <summary>
        /// These hooks accept every add, disconnect and remove request.
        /// </summary>
        public bool AddProjectNodeValid(string refid, string parentid, string catalogueid)
        {
            return true;
        }

        public bool DisconnectNodeValid(string id)
        {
            return true;
        }

        public bool RemoveProjectNodeValid(string refid, string id)
        {
            return true;
        }
		/// <summary>
		/// The handlers below here to OnUploadNode take no action; state changes reach the rows
		/// through the node events.
		/// </summary>
		public void OnProjectNameChanged(string name)
		{
		}

		public void OnSaveProjectNode(string id, bool success)
        {

        }

        public void OnChanged(bool changed)
        {

        }
        
        public void OnConnectNode(string id)
        {

        }

        public void OnDisconnectNode(string id)
        {

        }

        public void OnDownloadNode(string id, bool success)
        {

        }

        public void OnUploadNode (string id, bool success)
        {

        }

        /// <summary>
        /// Registers for the new node's events even when it is invisible, so a later OnVisible
        /// arrives; a visible node gets its row and becomes the kernel selection.
        /// </summary>
        public void OnAddProjectNode(string refid, string id)
        {
            modDebug.TraceIn();
            if (!this.IsDisposed && m_TransactionCount <= 0)
            {
                PWID.IPACTwareProjectNode node;

                node = m_Source.PWBO.Project().GetProjectNode(id);
                if (node != null)
                {
                    node.AddEventSink(this);
                    if (node is PWID.IPACTwareProjectNode3)
                        ((PWID.IPACTwareProjectNode3)node).AddEventSink3(this);
                    if (node.Visible)
                    {
                        if (InvokeRequired)
                        {
                            AddProjectNodeDelegate d = new AddProjectNodeDelegate(AddProjectNode);
                            object[] o = new object[] { node };

                            BeginInvoke(d, o);
                        }
                        else
                        {
                            AddProjectNode(node);
                        }
                    }
                }
            }
            modDebug.TraceOut();
        }

        /// <summary>
        /// Moves leave the rows as they are; only tracing runs.
        /// </summary>
        public void OnMoveProjectNode(string id, string newparentid, string oldparentid)
        {
            modDebug.TraceIn();

            modDebug.TraceOut();
        }

		#endregion IPACTwareProject Events

		#region IPACTwareProjectNode Events


		/// <summary>
		/// Updates the icon of the node's row; ignored during a transaction.
		/// </summary>
		public void OnIcon(PWID.IPACTwareDescriptor descriptor, System.Drawing.Icon icon)
		{
            modDebug.TraceIn();
            if (!this.IsDisposed && m_TransactionCount <= 0)
            {

                int i;
                string id = descriptor.id;

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        if (InvokeRequired)
                        {
                            UpdateRowDataDelegate d = new UpdateRowDataDelegate(UpdateRowIcon);
                            // The row index is taken now, when the event arrives, and used when
                            // the queued call runs.
                            object[] o = new object[] { i, (PWID.IPACTwareProjectNode)descriptor };

                            BeginInvoke(d, o);
                            break;
                        }
                        UpdateRowIcon(i, (PWID.IPACTwareProjectNode)descriptor);
                        break;
                    }
                }
            }
            modDebug.TraceOut();
		}

		/// <summary>
		/// The added or removed row follows node.Visible at the time of the call, not the visible
		/// argument.
		/// </summary>
		public void OnVisible(PWID.IPACTwareDescriptor descriptor, bool visible)
		{
            modDebug.TraceIn();
            if (!this.IsDisposed && m_TransactionCount <= 0)
            {
                if (InvokeRequired)
                {
                    UpdateProjectNodeDelegate d = new UpdateProjectNodeDelegate(UpdateProjectNodeVisible);
                    object[] o = new object[] { (PWID.IPACTwareProjectNode)descriptor };

                    BeginInvoke(d, o);
                }
                else
                {
                    UpdateProjectNodeVisible((PWID.IPACTwareProjectNode)descriptor);
                }
            }

            modDebug.TraceOut();
		}

		/// <summary>
		/// This and the following node handlers update their row directly on the calling thread and
		/// also run during transactions.
		/// </summary>
		public void OnCaption(PWID.IPACTwareDescriptor descriptor, string caption)
		{


            modDebug.TraceIn();
            if (!this.IsDisposed)
            {
                int i;

                string id = descriptor.id;

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeCaption(i, (PWID.IPACTwareProjectNode)descriptor);
                        break;
                    }
                }
            }
            modDebug.TraceOut();
        }

		/// <summary>
		/// Repaints the data-changed image and key for the node's row.
		/// </summary>
		public void OnChangeState(PWID.IPACTwareDescriptor descriptor, PWID.PACTwareEnumNodeChangeState state)
		{
            modDebug.TraceIn();
            if (!this.IsDisposed)
            {
                int i;

                string id = descriptor.id;

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeChangeState(i, (PWID.IPACTwareProjectNode)descriptor);
                        break;
                    }
                }
            }
            modDebug.TraceOut();
		}

		/// <summary>
		/// Restyles the node's row for its new online state.
		/// </summary>
		public void OnOnlineState(PWID.IPACTwareDescriptor descriptor, PWID.PACTwareEnumNodeOnlineState state)
		{
            modDebug.TraceIn();
            if (!this.IsDisposed)
            {
                int i;

                string id = descriptor.id;

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeConnectState(i, (PWID.IPACTwareProjectNode)descriptor);
                        break;
                    }
                }
            }
            modDebug.TraceOut();
		}


		/// <summary>
		/// Repaints the device-changed image and key for the node's row.
		/// </summary>
		public void OnDeviceChangeState(PWID.IPACTwareDescriptor descriptor, PWID.PACTwareEnumDeviceChangeState oldstate, PWID.PACTwareEnumDeviceChangeState newstate)
		{
            modDebug.TraceIn();
            if (!this.IsDisposed)
            {
                int i;
                string id = descriptor.id;

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeDeviceChangeState(i, (PWID.IPACTwareProjectNode)descriptor);
                        break;
                    }
                }
            }
            modDebug.TraceOut();
		}

		/// <summary>
		/// Shows the new address and recomputes its sort key.
		/// </summary>
		public void OnAddress(PWID.IPACTwareDescriptor descriptor, string oldaddress, string newaddress)
		{
            modDebug.TraceIn();
            if (!this.IsDisposed)
            {
                int i;
                string id = descriptor.id;

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeAddress(i, newaddress);
                        break;
                    }
                }
            }
            modDebug.TraceOut();
		}

		/// <summary>
		/// Shows the new tag name whatever success reports.
		/// </summary>
		public void OnSetTagname(PWID.IPACTwareDescriptor descriptor, string oldtagname, string newtagname, bool success)
		{
            modDebug.TraceIn();
            if (!this.IsDisposed)
            {
                int i;
                string id = descriptor.id;

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    if ((string)gridData[i, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeTagname(i, newtagname);
                        break;
                    }
                }
            }
            modDebug.TraceOut();

		}

        /// <summary>
        /// Node state changes do not affect the view.
        /// </summary>
        public void OnProejctNodeState(PWID.IPACTwareDescriptor descriptor, PWID.PACTwareEnumProjectNodeState oldstate, PWID.PACTwareEnumProjectNodeState newstate)
        {
        }
		#endregion

        #region IPACTwareTransactionEvents Events

        /// <summary>
        /// Lowers the transaction depth, and when it reaches zero rebuilds the view once,
        /// registering node sinks if a project was opened or created meanwhile. Start, start, end,
        /// end rebuilds only at the second end; an end arriving at depth zero is ignored.
        /// </summary>
        public void OnTransactionEnd(string invokeid, bool success)
        {
            modDebug.TraceIn();

            if (!this.IsDisposed && m_TransactionCount > 0)
            {
                m_TransactionCount--;
                if (m_TransactionCount <= 0)
                {
                    // The pending flag is read and reset before the rebuild, so a later
                    // transaction starts without it.
                    bool callbacks = m_RefreshCallbacks;
                    m_RefreshCallbacks = false;
                    m_TransactionCount = 0;
                    if (InvokeRequired)
                    {
                        FillProjectViewDelegate d = new FillProjectViewDelegate(FillProjectview);
                        object[] o = new object[] { callbacks };

                        BeginInvoke(d, o);
                    }
                    else
                    {
                        FillProjectview(callbacks);
                    }
                }

            }

            modDebug.TraceOut();
        }

        /// <summary>
        /// Nesting is counted without regard to invokeid.
        /// </summary>
        public void OnTransactionStart(string invokeid)
        {
            modDebug.TraceIn();

            m_TransactionCount++;

            modDebug.TraceOut();
        }

        #endregion IPACTwareTransactionEvents Events


        #region IPACTwareKernelEvents Events

        /// <summary>
        /// Mirrors the kernel's selection in the grid.
        /// </summary>
        public void OnSelectProjectNode(PWID.IPACTwareProjectNode node)
        {
            modDebug.TraceIn();
            if (!this.IsDisposed)
            {
                if (InvokeRequired)
                {
                    SelectProjectNodeDelegate d = new SelectProjectNodeDelegate(SelectProjectNode);
                    object[] o = new object[] { node };

                    BeginInvoke(d, o);
                }
                else
                {
                    SelectProjectNode(node);
                }
            }
            modDebug.TraceOut();
        }

        /// <summary>
        /// Catalogue and clipboard selections, and saving, do not affect the view.
        /// </summary>
        public void OnSelectCatalogueNode(PWID.IPACTwareCatalogueNode node)
        {
        }

        public void OnSelectClipboardNode(PWID.IPACTwareProjectNode node)
        {

        }

        public void OnSaveProject()
        {
        }

        /// <summary>
        /// A new project brings new nodes, so the rebuild registers their sinks; during a
        /// transaction it only records that the closing rebuild must do so.
        /// </summary>
        public void OnNewProject(bool success)
        {
            modDebug.TraceIn();
            if (!this.IsDisposed)
            {
                if (m_TransactionCount <= 0)
                {
                    if (InvokeRequired)
                    {
                        FillProjectViewDelegate d = new FillProjectViewDelegate(FillProjectview);
                        object[] o = new object[] { true };

                        BeginInvoke(d, o);
                    }
                    else
                    {
                        FillProjectview(true);
                    }
                }
                else
                {
                    m_RefreshCallbacks = true;
                }
            }
            modDebug.TraceOut();
        }

        public void OnScanDeviceCatalgue(bool success)
        {
        }

        #endregion IPACTwareKernelEvents Events

        #region IPACTwareAction Events

        /// <summary>
        /// Implemented explicitly because its name clashes with the node OnChangeState handler; it
        /// does nothing.
        /// </summary>
        void PWID.IPACTwareActionEvents.OnChangeState(string id, bool state)
        {

        }

        public bool ScanDeviceCatalogueValid()
        {
            return true;
        }

        public void OnOpenProject(bool success)
        {
            // An opened project brings new nodes, which need the sinks just as a new one does.
            OnNewProject(success);
		}
        #endregion IPACTwareAction Events

        #region GUI callback


        /// <summary>
        /// A double click cancels the pending rename; a left double click on a data row opens the
        /// edit form.
        /// </summary>
        private void gridData_BeforeDoubleClick(object sender, C1.Win.C1FlexGrid.BeforeMouseDownEventArgs e)
        {
            m_StartRowEditor = false;
            if (m_LastMouseButton == MouseButtons.Left && m_LastClickedRow > 0)
            {
                EditNodeDelegate d = new EditNodeDelegate(EditNode);
                object[] o = new object[] { m_LastClickedRow };

                // Queued so EditNode runs after the grid finishes the mouse event; Cancel stops
                // the grid's own double-click handling.
                BeginInvoke(d, o);
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Arms the delayed rename on a left click in column 0 of the same row as the previous
        /// click, when that row's node is the kernel selection and a device; the timer then opens
        /// the editor unless something clears the flag first.
        /// </summary>
        private void gridData_BeforeMouseDown(object sender, C1.Win.C1FlexGrid.BeforeMouseDownEventArgs e)
        {
            C1.Win.C1FlexGrid.HitTestInfo hit;
            PWID.IPACTwareProjectNode projnod = null;

            m_StartRowEditor = false;

            hit = gridData.HitTest(new Point(e.X, e.Y));
            if (e.Button == MouseButtons.Left && hit.Row > 0 && hit.Column == CCOL_ID_TAG && m_LastClickedRow == hit.Row)
            {
                projnod = m_Source.PWBO.Project().GetProjectNode((string)gridData[hit.Row, CCOL_NODEID]); ;
                if (projnod != null && projnod == m_Source.PWBO.SelectedProjectNode)
                {
                    if (projnod.Typ == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
                    {
                        m_StartRowEditor = true;
                        m_EditTimer.Start();
                    }
                }
            }

            // Every press updates the last row, header and misses included.
            m_LastClickedRow = hit.Row;
        }

        /// <summary>
        /// Takes over sorting: the column and order are stored for rebuilds and saving, and the
        /// sort key comes from the hidden numeric column where one exists; Handled keeps the grid
        /// from running its own sort.
        /// </summary>
        private void gridData_BeforeSort(object sender, C1.Win.C1FlexGrid.SortColEventArgs e)
        {
            int i;

            m_SortColumnName = ((C1.Win.C1FlexGrid.Column)gridData.Cols[e.Col]).Name;
            m_SortOrder = e.Order;

            int icol = GetSortColumn(e.Col);
            if (m_TableView)
            {
                // In the table the whole grid is sorted, and an EMPTYROOT row, if one is present,
                // is moved to the end.
                gridData.Sort(e.Order, icol);

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {

                    if ((NODETYPE)gridData[i, CCOL_TYPE] == NODETYPE.EMPTYROOT)
                    {
                        ((C1.Win.C1FlexGrid.Row)gridData.Rows[i]).Move(((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count - 1);
                        break;
                    }
                }
            }
            else
            {
                PWID.IPACTwareProjectNode projnod;

                for (i = 1; i < ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {

                    // In the tree only child groups whose first child is a device node are sorted,
                    // so the hierarchy is kept.
                    if (gridData.Rows[i].Node.Children > 0)
                    {
                        projnod = m_Source.PWBO.Project().GetProjectNode((string)gridData[i + 1, CCOL_NODEID]);
                        if (projnod != null && projnod.Typ == PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE)
                        {
                            ((C1.Win.C1FlexGrid.C1FlexGridBase)gridData).Rows[i].Node.Sort(e.Order, icol, icol);
                        }
                    }
                }

                // Keeps the selected row in view after sorting.
                if (gridData.RowSel > 0)
                    gridData.Rows[gridData.RowSel].Node.EnsureVisible();
            }
            e.Handled = true;
        }

        /// <summary>
        /// Collapsing cancels a pending rename.
        /// </summary>
        private void gridData_BeforeCollapse(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
        {
            m_StartRowEditor = false;
        }

        /// <summary>
        /// Adds a node from a drop whose text is an id: first looked up as a clipboard node, whose
        /// copy is added, then as a catalogue entry, which creates a new node. The target row gives
        /// the parent, the host row none; IsValidParent must accept the pair. The new row then
        /// appears through OnAddProjectNode.
        /// </summary>
        private void gridData_DragDrop(object sender, DragEventArgs e)
        {
            m_StartRowEditor = false;
            C1.Win.C1FlexGrid.HitTestInfo hit = gridData.HitTest(gridData.PointToClient(new Point(e.X, e.Y)));


            // The header row and areas outside the rows take no drops.
            if (hit.Row > 0)
            {
                string id;
                string pnid = "";
                string cnid = "";
                PWID.IPACTwareProjectNode projnode = null;
                PWID.IPACTwareProjectNode parent = null;
                PWID.IPACTwareCatalogueNode node = null;

                if (e.Data.GetDataPresent(DataFormats.Text))
                {
                    Cursor = Cursors.WaitCursor;
                    id = (string)e.Data.GetData(DataFormats.Text);

                    try
                    {
                        // A lookup that throws counts as not found.
                        projnode = m_Source.PWBO.Clipboard().GetProjectNode(id);
                    }
                    catch
                    {
                        projnode = null;
                    }

                    if (projnode == null)
                    {
                        try
                        {
                            node = m_Source.PWBO.Catalogue().Item(id);
                        }
                        catch
                        {
                            node = null;
                        }
                    }
                    else
                    {
                        // Clipboard drops pass the clipboard id and no catalogue id; catalogue
                        // drops do the reverse.
                        pnid = id;
                        node = projnode.CatalogueObject;
                    }

                    if (node != null)
                    {
                        // Dropping on the host row gives an empty parent id, meaning top level.
                        NODETYPE nodetyp = (NODETYPE)gridData[hit.Row, CCOL_TYPE];

                        if (nodetyp == NODETYPE.PROJECTNODE)
                        {
                            id = (string)gridData[hit.Row, CCOL_NODEID];
                        }
                        else
                        {
                            id = "";
                        }

                        parent = m_Source.PWBO.Project().GetProjectNode(id);
                        if (IsValidParent(node, parent))
                        {
                            if (pnid == "")
                            {
                                cnid = ((PWID.IPACTwareDescriptor)node).id;
                            }

                            // The project receives parent id, clipboard id, catalogue id and a
                            // fresh invoke id.
                            m_Source.PWBO.Project().AddProjectNode(id, pnid, cnid, clsGuid.GetGuid());
                        }
                    }
                    Cursor = null;
                }
            }
        }

        /// <summary>
        /// This applies the same lookup and parent check as gridData_DragDrop. Move (clipboard node) or
        /// Copy (catalogue entry) is offered only where the drop would be accepted.
        /// </summary>
        private void gridData_DragOver(object sender, DragEventArgs e)
        {
            C1.Win.C1FlexGrid.HitTestInfo hit;
            // Staying None refuses the drop over the header, empty area, unknown ids and
            // unsuitable parents.
            DragDropEffects effect = DragDropEffects.None;

            m_StartRowEditor = false;
            hit = gridData.HitTest(gridData.PointToClient(new Point(e.X, e.Y)));
            if (hit.Row > 0)
            {
                string id;
                PWID.IPACTwareProjectNode projnode = null;
                PWID.IPACTwareCatalogueNode node = null;

                if (e.Data.GetDataPresent(DataFormats.Text))
                {
                    id = (string)e.Data.GetData(DataFormats.Text);
                    try
                    {
                        projnode = m_Source.PWBO.Clipboard().GetProjectNode(id);
                    }
                    catch
                    {
                        projnode = null;
                    }

                    if (projnode == null)
                    {
                        try
                        {
                            node = m_Source.PWBO.Catalogue().Item(id);
                        }
                        catch
                        {
                            node = null;
                        }
                    }
                    else
                    {
                        node = projnode.CatalogueObject;
                    }

                    if (node != null)
                    {
                        NODETYPE nodetyp = (NODETYPE)gridData[hit.Row, CCOL_TYPE];

                        if (nodetyp == NODETYPE.PROJECTNODE)
                        {
                            id = (string)gridData[hit.Row, CCOL_NODEID];
                        }
                        else
                        {
                            id = "";
                        }
                        if (IsValidParent(node, m_Source.PWBO.Project().GetProjectNode(id)))
                        {
                            // Move is offered for clipboard nodes, Copy for catalogue entries.
                            effect = (projnode != null) ? DragDropEffects.Move : DragDropEffects.Copy;
                        }
                    }
                }
            }

            e.Effect = effect;
        }


        /// <summary>
        /// Handles only keys pressed alone or with Ctrl; any Shift or Alt combination is ignored.
        /// </summary>
        private void gridData_KeyDown(object sender, KeyEventArgs e)
        {
            if (!e.Handled)
            {
                bool normal = false;
                bool ctrl = false;

                if (!e.Shift && !e.Alt)
                {
                    if (e.Control)
                    {
                        ctrl = true;
                    }
                    else
                    {
                        normal = true;
                    }
                }

                if (normal)
                {
                    switch (e.KeyCode)
                    {
                        case Keys.Delete:
							// Delete needs the planning engineer flag here and the maintenance
							// role inside DeleteSelectedProjectNode.
							if (m_UserFlags[3])
							{
	                            DeleteSelectedProjectNode();
	                            e.Handled = true;
							}
                            break;
                        case Keys.F2:
                            // F2 renames only editable rows (nodes implementing
                            // IPACTwareProjectNode3) while the TAG column is selected.
                            if (gridData.Row > 0 && ((C1.Win.C1FlexGrid.Row)gridData.Rows[gridData.Row]).AllowEditing && ((C1.Win.C1FlexGrid.Column)gridData.Cols[gridData.ColSel]).Name == CCOL_TAG)
                            {
                                gridData.StartEditing();
                                e.Handled = true;
                            }
                            break;
                    }
                }

                if (ctrl)
                {
                    switch (e.KeyCode)
                    {
                        // Ctrl+W is left unhandled.
                        case Keys.W:
                            break;
                        case Keys.C:
                            // Copy has no flag check here; CopySelectedProjectNodeToClipboard
                            // checks the maintenance role itself.
                            CopySelectedProjectNodeToClipboard();
                            e.Handled = true;
                            break;
                        case Keys.X:
							if (m_UserFlags[3])
							{
	                            // Cut deletes only after the copy succeeded.
	                            if (CopySelectedProjectNodeToClipboard())
	                            {
	                                DeleteSelectedProjectNode();
	                            }
	                            e.Handled = true;
							}
                            break;
                        case Keys.V:
							if (m_UserFlags[3])
							{
	                            PWID.IPACTwareProjectNode node = null;
	                            PWID.IPACTwareProjectNode srcnode = null;
	                            string id = "";

	                            Cursor = Cursors.WaitCursor;

	                            // Without a selected node the parent id stays "", so the clipboard
	                            // node is pasted at top level.
	                            node = m_Source.PWBO.SelectedProjectNode;
	                            if (node != null)
	                            {
	                                id = ((PWID.IPACTwareDescriptor)node).id;
	                            }

	                            srcnode = m_Source.PWBO.SelectedClipboardNode;
	                            if (srcnode != null)
	                            {
	                                m_Source.PWBO.Project().AddProjectNode(id, ((PWID.IPACTwareDescriptor)srcnode).id, "", clsGuid.GetGuid());
	                            }
	                            e.Handled = true;
	                            Cursor = null;
							}
                            break;
                    }
                }
            }
        }

		/// <summary>
		/// Updates the tooltip and starts a drag once the pointer leaves the drag box.
		/// </summary>
		private void gridData_MouseMove(object sender, MouseEventArgs e)
        {
            C1.Win.C1FlexGrid.HitTestInfo hit;
            string tooltip;

            hit = gridData.HitTest(new Point(e.X, e.Y));
            // Header cells show their column tooltip; node rows show the device caption in every
            // column except TAG.
            if (hit.Row == 0 && hit.Column > -1)
            {
                tooltip = GetHeaderTooltip(gridData.Cols[hit.Column].Name);
            }
            else if (hit.Row > 0)
            {
                string colname = gridData.Cols[hit.Column].Name;

                if (colname != CCOL_TAG)
                {
                    tooltip = (string)gridData[hit.Row, CCOL_DEVICE];
                }
                else
                {
                    tooltip = "";
                }
            }
            else
            {
                tooltip = "";
            }
            // The tooltip is set only when it changes, so moving within the same text leaves the
            // shown tooltip alone.
            if (ToolTip.GetToolTip(gridData) != tooltip)
                ToolTip.SetToolTip(gridData, tooltip);

			// Dragging needs the planning engineer flag, the left button, a drag box set by
			// MouseDown and a data row under the pointer.
			if (m_UserFlags[3] && e.Button == MouseButtons.Left && m_DragBox != Rectangle.Empty && !m_DragBox.Contains(e.X, e.Y) && hit.Row > 0)
			{
                string id;

                NODETYPE nodetyp = (NODETYPE)gridData[hit.Row, CCOL_TYPE];

                if (nodetyp == NODETYPE.PROJECTNODE)
                {
                    id = (string)gridData[hit.Row, CCOL_NODEID];
                    // The dragged data is the node id of the row now under the pointer as text,
                    // which gridData_DragOver and gridData_DragDrop look up.
                    gridData.DoDragDrop(id, DragDropEffects.Move | DragDropEffects.Copy);
                }
			}
        }

		/// <summary>
		/// Clearing the box stops later moves from starting a drag.
		/// </summary>
		private void gridData_MouseUp(object sender, MouseEventArgs e)
        {
            m_DragBox = Rectangle.Empty;
        }

        /// <summary>
        /// Remembers the button for the double-click edit and, for a left press on a row, the drag
        /// box that gridData_MouseMove leaves to drag the node out. A right click on the header
        /// offers the column and table view menu, on a project node the device menu of its device
        /// object.
        /// </summary>
        private void gridData_MouseDown(object sender, MouseEventArgs e)
        {
            C1.Win.C1FlexGrid.HitTestInfo hit = gridData.HitTest(new Point(e.X, e.Y));

            m_LastMouseButton = e.Button;
            if (e.Button == MouseButtons.Left && hit.Row > 0)
            {
                Size size = SystemInformation.DragSize;
                // The box is centred on the press point; with a 4x4 drag size, a press at (100,
                // 50) gives the box from (98, 48) to (102, 52).
                m_DragBox = new Rectangle(new Point(e.X - size.Width / 2, e.Y - size.Height / 2), size);
            }
            else
            {
                m_DragBox = Rectangle.Empty;
            }
            // Only the right button opens a menu.
            if (e.Button != MouseButtons.Right)
                return;
            if (hit.Row == 0)
            {
                ContextMenu menu = new ContextMenu();
                // The item index is the CCOL_ID_ of the column, as mnHeaderColumn_Click expects.
                for (int i = 0; i < m_HeaderToolTip.Length; i++)
                    menu.MenuItems.Add(m_HeaderToolTip[i], new EventHandler(mnHeaderColumn_Click)).Checked = gridData.Cols[GetColnameFromIndex(i)].Visible;
                // A separator and then the item switching to the other view follow the column
                // items.
                menu.MenuItems.Add("-");
                menu.MenuItems.Add(m_TableView ? m_TreeViewStr : m_TableViewStr, new EventHandler(mnHeaderTableView_Click));
                menu.Show(gridData, new Point(e.X, e.Y));
            }
            else if (hit.Row > 0 && (NODETYPE)gridData[hit.Row, CCOL_TYPE] == NODETYPE.PROJECTNODE)
            {
                // The UI kernel shows the device menu of the clicked node.
                PWID.IPACTwareProjectNode node = m_Source.PWBO.Project().GetProjectNode((string)gridData[hit.Row, CCOL_NODEID]);
                if (node != null)
                    m_Source.PWPOUiKernel.ShowDeviceMenu(node);
            }
        }


        /// <summary>
        /// Passes the grid selection to the kernel unless a rebuild is running; the host row, the
        /// header and no row all select null.
        /// </summary>
        private void gridData_RowColChange(object sender, System.EventArgs e)
        {
            m_StartRowEditor = false;
            if (!m_ChangeBlocked)
            {
                if (gridData.RowSel > 0)
                {
                    // Rows whose TYPE cell is still empty are skipped.
                    if (gridData[gridData.RowSel, CCOL_TYPE] != null)
                    {
                        switch ((NODETYPE)gridData[gridData.RowSel, CCOL_TYPE])
                        {
                            case NODETYPE.EMPTYROOT:
                                m_Source.PWBO.SelectedProjectNode = null;
                                break;
                            case NODETYPE.PROJECTNODE:
                                m_Source.PWBO.SelectedProjectNode = m_Source.PWBO.Project().GetProjectNode((string)gridData[gridData.RowSel, CCOL_NODEID]);
                                break;
                        }
                    }
                }
                else
                {
                    m_Source.PWBO.SelectedProjectNode = null;
                }
            }
        }
     
        /// <summary>
        /// Applies a TAG edit to the node through SetTagname; when that fails or the node cannot be
        /// renamed, the editor text falls back to the current tag.
        /// </summary>
        private void gridData_ValidateEdit(object sender, C1.Win.C1FlexGrid.ValidateEditEventArgs arg)
        {
            if (((C1.Win.C1FlexGrid.Column)gridData.Cols[arg.Col]).Name == CCOL_TAG)
            {
                bool success = false;
                string tagname = gridData.Editor.Text;
                PWID.IPACTwareProjectNode projnod = m_Source.PWBO.Project().GetProjectNode((string)gridData[gridData.RowSel, CCOL_NODEID]);
                // An unchanged tag name is not sent.
                if (projnod != null && projnod.Tagname != tagname)
                {
                    if (projnod is PWID.IPACTwareProjectNode3)
                        success = ((PWID.IPACTwareProjectNode3)projnod).SetTagname(tagname);
                    if (!success)
                        gridData.Editor.Text = projnod.Tagname;

                }

            }
        }

        /// <summary>
        /// Runs on a thread-pool thread, so StartEdit is queued to the UI thread; a user below
        /// maintenance never gets the editor.
        /// </summary>
        private void m_EditTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            if (m_UserFlags[2] && !this.IsDisposed)
                BeginInvoke(new StartEditDelegate(StartEdit));
        }

        #endregion GUI callback

        #region GUI contextmenu
        /// <summary>
        /// Toggles the column of the clicked header menu item; the item index equals its CCOL_ID_
        /// value.
        /// </summary>
        private void mnHeaderColumn_Click(object sender, System.EventArgs e)
		{
            modDebug.TraceIn();
            var mn = (MenuItem)sender;
            var colname = "";


            colname = GetColnameFromIndex(mn.Index);

            if (colname != "")
            {
                ((C1.Win.C1FlexGrid.Column)gridData.Cols[colname]).Visible = !((C1.Win.C1FlexGrid.Column)gridData.Cols[colname]).Visible;
                // A column shown again with a width under 2 gets its designer width back.
                if (((C1.Win.C1FlexGrid.Column)gridData.Cols[colname]).Visible && gridData.Cols[colname].Width < 2)
                {
                    gridData.Cols[colname].Width = GetDefColWidth(colname);
                }
            }

            modDebug.TraceOut();
		}

		/// <summary>
		/// Switches between the tree and the table.
		/// </summary>
		private void mnHeaderTableView_Click(object sender, EventArgs e)
		{
            modDebug.TraceIn();
            m_TableView = !m_TableView;
            if (m_TableView)
            {
                int i;
                // To reach the table, every row is made flat and given the normal style, and the
                // host row 1 is removed; rows keep their current order.
                C1.Win.C1FlexGrid.CellStyle normal = gridData.Styles[CSTYLE_NORMAL];

                Cursor = Cursors.WaitCursor;
                gridData.SuspendLayout();
                for (i=1; i<((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count; i++)
                {
                    ((C1.Win.C1FlexGrid.Row)gridData.Rows[i]).Style = normal;
                    ((C1.Win.C1FlexGrid.Row)gridData.Rows[i]).IsNode = false;
                }
                gridData.Rows.Remove(1);
                gridData.ResumeLayout();
                Cursor = null;
            }
            else
            {
                // Back to the tree, the rows are rebuilt without registering sinks again, since
                // every node already has them.
                gridData.Rows.RemoveRange(1, ((C1.Win.C1FlexGrid.RowColCollection)gridData.Rows).Count - 1);
                FillProjectview(false);
            }
            modDebug.TraceOut();
        }
        #endregion GUI contextmenu
    }
}
