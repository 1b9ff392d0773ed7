/*
 * Combo control for enum values held as text: SelectComboBoxEntry selects the item equal to the
 * value string instead of matching numeric keys.
 */
using System;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Engine;
using System.Windows.Forms;
using Ixmetia.DTMKit.Trace;

namespace Ixmetia.DTMKit.Controls.Parameter.DerivedParameterControls
{
    public class ParameterCombiControlCOMM : ParameterCombiControl
    {
        public ParameterCombiControlCOMM(Kernel kernel, ParameterDataSet editDataSet, DeviceDescription.Parameter parameter) :
            base(kernel, editDataSet, parameter)
        {

        }
        protected override void SelectComboBoxEntry(ComboBox comboBox)
        {
            try
            {
                // A value that is not a string becomes null here, which clears the selection.
                comboBox.SelectedItem = this.mParameterValue.Value as string;
            }
            catch (Exception e)
            {
                KitLogger.GetErrorLogger().Error("Error during selecting ComboBox value!", e);
            }
        }
    }
}
