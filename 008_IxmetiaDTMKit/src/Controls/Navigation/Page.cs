/*
 * Turns parameter views into navigation pages. The abstract Page gives the panel a control, a
 * read-only flag and a release step, and ParameterPage fills these from one ListControl built for
 * a single parameter group. ParameterPage subscribes to the list's accept event in its constructor
 * and forwards each accepted control to its own OnAcceptChangedParameter delegate.
 * PrepareToRelease removes that subscription before it releases the list, so the released list no
 * longer calls into the page.
 */
using System.Collections;
using System.Windows.Forms;
using Ixmetia.DTMKit.Controls.Parameter;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Engine;

namespace Ixmetia.DTMKit.Controls.Navigation
{
    /// <summary>
    /// A page of the navigation: the control shown in the panel when its tree node is selected.
    /// </summary>
    public abstract class Page
    {
        public abstract Control View { get; }
        public abstract bool ReadOnly { get; }
        public abstract void PrepareToRelease();
    }

    /// <summary>
    /// The page of a parameter group: a Ixmetia.DTMKit.Controls.Parameter.ListControl with the group's parameters.
    /// </summary>
    public class ParameterPage : Page
    {
        private readonly Ixmetia.DTMKit.Controls.Parameter.ListControl mList;

        /// <summary>
        /// This is a public delegate field, not an event, so any holder can assign or invoke it.
        /// While it is null, accepted changes are not passed on.
        /// </summary>
        public AcceptChangedParamDelegate OnAcceptChangedParameter;

        public ParameterPage(bool directMode, bool directDeviceAccess, Kernel kernel, ParameterGroup group, Ixmetia.DTMKit.DeviceDescription.Manager manager,
            ParameterDataSet editDataSet, ParameterControlFactory factory, Hashtable allGUIGroups)
        {
            mList = new Ixmetia.DTMKit.Controls.Parameter.ListControl(directMode, directDeviceAccess, group, kernel, manager, editDataSet, factory, allGUIGroups);
            mList.OnAcceptChangedParameter += OnAcceptChangedParameterReceived;
        }

        public Ixmetia.DTMKit.Controls.Parameter.ListControl ParameterView { get { return mList; } }
        public override Control View { get { return mList; } }
        /// <summary>
        /// The page is read-only exactly when its list is.
        /// </summary>
        public override bool ReadOnly { get { return mList.ReadOnly; } }

        public void EnableDisableParameterControls(bool isOnline)
        {
            mList.EnableDisableParameterControls(isOnline);
        }

        public override void PrepareToRelease()
        {
            mList.OnAcceptChangedParameter -= OnAcceptChangedParameterReceived;
            mList.PrepareToRelease();
        }

        private void OnAcceptChangedParameterReceived(ParameterControl control)
        {
            if (OnAcceptChangedParameter != null)
                OnAcceptChangedParameter(control);
        }
    }
}
