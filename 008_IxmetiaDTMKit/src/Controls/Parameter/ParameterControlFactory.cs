/*
 * Chooses the concrete ParameterControl subclass for a parameter, based on whether it is a
 * function, has an enumeration, or is a number.
 */
using System;

using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Controls.Parameter.DerivedParameterControls;
using Ixmetia.DTMKit.Engine;

namespace Ixmetia.DTMKit.Controls.Parameter
{
	using Parameter = Ixmetia.DTMKit.DeviceDescription.Parameter;
	public class ParameterControlFactory
	{
		public ParameterControlFactory()
		{
		}
	
		/// <summary>
		/// A function parameter always gets the function control, even if it has an enum. An enum
		/// parameter gets the combi control when it is a ParameterNumber and the COMM variant
		/// otherwise, and any other parameter gets the text control.
		/// </summary>
		public virtual ParameterControl CreateParameterControl(Parameter _p, ParameterDataSet editDataSet , Kernel kernel)
		{
			ParameterControl result = null;

			if (_p.IsFunction)
			{
				result = new ParameterFunctionControl(kernel, editDataSet, _p);
			}
			else if (_p.Enum != null)
			{
				if (_p is ParameterNumber)
				{
					result = new ParameterCombiControl(kernel, editDataSet, _p);
				}
				else
				{
					result = new ParameterCombiControlCOMM(kernel, editDataSet, _p);
				}
			}
			else
			{
				result = new ParameterTextControl(kernel, editDataSet, _p);
			}
			return result;
		}
	}
}
