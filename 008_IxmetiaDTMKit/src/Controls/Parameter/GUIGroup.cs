using System;
using System.Collections;

using Ixmetia.Common.Remoting;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Trace;

namespace Ixmetia.DTMKit.Controls.Parameter
{
	/// <summary>
	/// This class is handle between ParameterControl and ParameterGroup
	/// It is the GUI equivalent to ParameterGroup, because we can't remote the ParameterGroup part (we've no DataSet on the remote site).
	/// </summary>
	public class GUIGroup : RemotingObject
	{
		/// <summary>
		/// Die ParameterGruppe der GUIGruppe (zuweisung im Konstruktor).
		/// </summary>
		private ParameterGroup mGroup;
		
		/// <summary>
		/// Das Elternelement. NULL bedeutet keine Eltern, ist sozusagen die Wurzel.
		/// </summary>
		private GUIGroup mParentGUIGroup;
		
		/// <summary>
		/// Eine Referenz auf das Elementset (zuweisung im Konstruktor)
		/// </summary>
		private ParameterDataSet mEditDataSet;

        /// <summary>
        /// Die ParameterGruppe der GUIGruppe.
        /// </summary>
        public ParameterGroup Group
        {
            get
            {
                return this.mGroup;
            }
        }

        /// <summary>
        /// Das Elternelement. NULL bedeutet keine Eltern, ist sozusagen die Wurzel.
        /// </summary>
        public GUIGroup ParentGUIGroup
        {
            get
            {
                return this.mParentGUIGroup;
            }
        }

        /// <summary>
        /// Eine Referenz auf die ParameterControls der Gruppe.
        /// </summary>
        private ArrayList mParameterControls = new ArrayList();

        /// <summary>
        /// Eine Referenz auf die Parameter 
        /// </summary>
        public ArrayList ParameterControls
        {
            get
            {
                return this.mParameterControls;
            }
            set
            {
                this.mParameterControls = value;
            }
        }

		/// <summary>
		/// liste einer GUIGruppe zu anderen GUIGruppen, welches sich im Zweig unter dieser befinden.
		/// </summary>
		private ArrayList mGUIGroups = new ArrayList();

		/// <summary>
		/// liste einer GUIGruppe zu anderen GUIGruppen.
		/// </summary>
		public ArrayList GUIGroups
		{
			get 
			{
				return this.mGUIGroups;
			} 
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="group">ParameterGroup to encapsulate</param>
		/// <param name="editDataSet">Referenz auf die ED funktionen</param>
		/// <param name="parentGUIGroup">parent GUIGruppe.</param>
		public GUIGroup(ParameterGroup group, ParameterDataSet editDataSet, GUIGroup parentGUIGroup)
		{
			this.mGroup = group;
			this.mEditDataSet = editDataSet;

			this.mParentGUIGroup = parentGUIGroup;

			// add this GUIGroup to the parent GUIGroup
			AddGUIGroupToParents(this);

			// handle dependency of ParameterGroup, because we want to hide/disable ourselve
			if (this.mGroup.Dependency.DependencyOnParameter != null)
			{
                // The group listens to the parameter it depends on and recomputes enablement
                // whenever that value changes.
                this.mEditDataSet.Read(this.mGroup.Dependency.DependencyOnParameter).ParameterChangedEvent += OnGroupDependencyParameterChanged;
			}
		}

		/// <summary>
		/// Add the GUIGroup to all the parents.
		/// </summary>
		/// <param name="_guiGroup">GUIGruppe die das Elternelement hinzugefügt werden soll.</param>
		private void AddGUIGroupToParents(GUIGroup _guiGroup)
		{
			// Walks up to the root, adding the same group at every level; for a group three levels
			// deep the parent, grandparent and root each list it.
			if (mParentGUIGroup != null)
			{
				mParentGUIGroup.GUIGroups.Add(_guiGroup);
				mParentGUIGroup.AddGUIGroupToParents(_guiGroup);
			}
		}

		private void  EnableChilds()
		{
			// mGUIGroups holds all descendants, so deeper groups are reached both directly and
			// through their parents and are set more than once; the result is the same.
			foreach (GUIGroup guiGroup in mGUIGroups)
			{
				guiGroup.AdjustVisibility();
			}

			foreach (ParameterControl parameterControl in this.mParameterControls)
			{
                parameterControl.IsMyGUIGroupEnabled = true;
			}
		}

		private void  DisableChilds()
		{
			foreach (GUIGroup guiGroup in mGUIGroups)
			{
				guiGroup.DisableChilds();
			}

			foreach (ParameterControl parameterControl in this.mParameterControls)
			{
                parameterControl.IsMyGUIGroupEnabled = false;
			}
		}

		#region
		/// <summary>
		/// Die Parameterelemente der Gruppe sollen nun angezeigt werden bzw sich deactivieren.
		/// </summary>
		/// <param name="e"></param>
		public void OnGroupDependencyParameterChanged(ParameterChangedEventArgs e)
		{
            string uuid = Guid.NewGuid().ToString();
            ParameterChangedEventLogger.EventHandlerStart(uuid, null, e);

			// manage visibility and activity
			AdjustVisibility();
            ParameterChangedEventLogger.EventHandlerEnd(uuid, null, e);
		}

        /// <summary>
        /// adjust hide or show
        /// </summary>
        public void AdjustVisibility()
        {
            // manage visibility and activity
            if (IsEnabled())
            {
                EnableChilds();
            }
            else
            {
                DisableChilds();
            }
        }

		/// <summary>
		/// Verbergt bzw activert das GuiGruppenelement.
		/// </summary>
		/// <returns></returns>
		public bool IsEnabled()
		{
			if (mParentGUIGroup != null)
            {
                // A disabled parent disables every group below it, whatever the group's own
                // dependency value is.
                if (!mParentGUIGroup.IsEnabled())
                {
                    return false;
                }
            }

			// Own condition evaluated against the edit set, so unsaved edits already affect
			// enablement.
			return this.mGroup.Dependency.CompareDependencyValue(this.mEditDataSet);
		}
		#endregion

		#region Check Group recuresiv if it has a parameter visible
		/// <summary>
		/// Prüft rekursiv ob die Gruppe Sichtbar ist.
		/// </summary>
		/// <param name="isDirectDeviceAccess"></param>
		/// <param name="isDirectMode"></param>
		/// <param name="rights"></param>
        /// <param name="checkAccessRights"></param>
		/// <returns>Gruppe Sichtbar?</returns>
        public bool CheckGroupVisibility(bool isDirectDeviceAccess, bool isDirectMode, IAccessRights rights, bool checkAccessRights)
		{
            return CheckVisibilityInternal(this, isDirectDeviceAccess, isDirectMode, rights, checkAccessRights);
		}
		#endregion

		#region Internal
		private bool CheckVisibilityInternal(GUIGroup guiGroup, bool isDirectDeviceAccess, bool isDirectMode, IAccessRights rights, bool checkAccessRights)
		{
			// A group is visible if it is enabled and any available parameter in it, or in any
			// listed descendant, passes the visibility check; availability is always checked
			// against this group's edit set.
			if (guiGroup.IsEnabled())
			{
				// check Params in GUIGroup
				foreach (DeviceDescription.Parameter parameter in guiGroup.Group.Parameters)
				{
					if( parameter.IsAvailable(this.mEditDataSet))
					{
                        if (parameter.CheckVisibility(isDirectDeviceAccess, isDirectMode, rights, checkAccessRights))
						{
							return true;
						}
					}
				}

				// check Childs
				foreach (GUIGroup tEnabled in guiGroup.GUIGroups)
				{
                    if (CheckVisibilityInternal(tEnabled, isDirectDeviceAccess, isDirectMode, rights, checkAccessRights))
					{
						return true;
					}
				}
			}

			return false;
		}
		#endregion
	}
}
