/*
 * Defines a small device DTM on the kit: ExampleDtm, registered under a ProgId, builds an
 * ExampleKernel when the base asks MakeKernel. The kernel's constructor gets its parameter set
 * from MakeConfiguration, which runs as an argument of the base constructor call, so before that
 * constructor. It then registers one function whose window type is ParameterWindow. That window,
 * once created for the function, puts the kit's ParameterUI into itself and hands it the DTM and
 * function id.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Label = Ixmetia.Common.Localization.Label;
using Manager = Ixmetia.DTMKit.DeviceDescription.Manager;
using Ixmetia.DTMKit.Configuration;
using Ixmetia.DTMKit.Controls.DTMActiveX;
using Ixmetia.DTMKit.Controls.Parameter;
using Ixmetia.DTMKit.DeviceDescription;
using Ixmetia.DTMKit.Engine;
using Ixmetia.DTMKit.FDT;

namespace Ixmetia.DTMKit.Example
{
    /// <summary>
    /// A small device DTM: three parameters (tag, temperature offset, unit) in one view and one
    /// function, the parameter window.
    /// </summary>
    [ProgId("Ixmetia.DTMKit.Example.Dtm")]
    public class ExampleDtm : DTMBO
    {
        protected override Kernel MakeKernel()
        {
            return new ExampleKernel(this);
        }

        /// <summary>
        /// Builds a new Guid object on each call, but always from the same literal, so every call
        /// returns the same value.
        /// </summary>
        protected override Guid MyGuid()
        {
            return new Guid("6F3C2B1E-8D4A-4C1B-9E57-0A1B2C3D4E5F");
        }
    }

    public class ExampleKernel : Kernel
    {
        /// <summary>
        /// Function id shared by the function registered below and by Main, which passes it to
        /// RunParameterWindow to open that function's window.
        /// </summary>
        public const int ParameterFunctionId = 1;

        /// <summary>
        /// MakeConfiguration is static because it is evaluated as an argument to the base
        /// constructor, where no instance member can be called yet.
        /// </summary>
        public ExampleKernel(DTMBObase bo) : base(bo, MakeConfiguration(bo))
        {
            ParameterDisplayFunction f = new ParameterDisplayFunction(ParameterFunctionId, "Parameter", typeof(ParameterWindow), null);
            f.ShowIdentificationArea = false;
            Functions.List.Add(f);
        }

        private static KernelConfiguration MakeConfiguration(DTMBObase bo)
        {
            Manager manager = new Manager();
            ParameterGroup group = new ParameterGroup("Setup", new Label("1"), new Label("Setup"));
            Parameter tag = new Parameter("TAG", "Tag", 0x10, ParameterDataType.String, new Label("Tag"));
            tag.ByteLength = 8;
            ParameterNumber offset = new ParameterNumber("OFFSET", "Offset", 0x11, ParameterDataType.Int16, new Label("Temperature offset"));
            ParameterNumber unit = new ParameterNumber("UNIT", "Unit", 0x12, ParameterDataType.Enum8, new Label("Unit"));
            // The unit is an 8-bit enum with two entries, 32 for degC and 33 for degF; the default
            // added below, (byte)32, selects degC.
            unit.Enum = new ParameterEnum();
            unit.Enum.Add(32, new Label("degC"));
            unit.Enum.Add(33, new Label("degF"));
            // Links the offset to the unit parameter, so the offset's unit is taken from the UNIT
            // value rather than fixed.
            offset.UnitParameter = unit;
            group.Parameters.Add(tag);
            group.Parameters.Add(offset);
            group.Parameters.Add(unit);
            // Each default value has the CLR type of its parameter's data type: string for String,
            // short for Int16, byte for Enum8.
            manager.AddParameter(tag, "TT-100");
            manager.AddParameter(offset, (short)0);
            manager.AddParameter(unit, (byte)32);
            manager.Views.Add(new ParameterView(group));

            KernelConfiguration configuration = new KernelConfiguration();
            // The parameter handler wraps both the business object and the manager holding the
            // group, the views and the defaults built above.
            configuration.Parameters = new Ixmetia.DTMKit.DeviceDescription.Parameters(bo, manager);
            configuration.DeviceType = new DTMDeviceType();
            configuration.DeviceType.Info = "Example temperature transmitter";
            configuration.DeviceType.VersionInformation.name = "Example DTM";
            configuration.DeviceType.VersionInformation.vendor = "Example";
            configuration.DeviceType.VersionInformation.version = "1.0.0";
            return configuration;
        }

        public override UserInformation CreateFDTUserInformation()
        {
            return new UserInformation(new AccessRights());
        }

        /// <summary>The kit's texts, in DTMKit beside the program.</summary>
        protected override string GetLocalizationPath()
        {
            // Resolved against the application domain's base directory, so the folder is found
            // beside the program whatever the current directory is.
            return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DTMKit");
        }
        protected override string GetFilepathManufacturerIcon() { return ""; }
        protected override ParameterSettings GetParameterSettings() { return new ParameterSettings(); }
    }

    /// <summary>The parameter window: the kit's ParameterUI in a DTMPO.</summary>
    [ProgId("Ixmetia.DTMKit.Example.ParameterWindow")]
    public class ParameterWindow : DTMPO
    {
        public ParameterUI UI { get; private set; }

        protected override void OnInit(int functionId)
        {
            // The UI is docked and added to the window's controls before Init gets the DTM and the
            // function id.
            UI = new ParameterUI(this, new ParameterControlFactory());
            UI.Dock = DockStyle.Fill;
            Controls.Add(UI);
            UI.Init(DTM, functionId);
        }

        protected override void OnPrepareToRelease()
        {
            // Uses the UI created in OnInit; if OnInit has not run, UI is null and this call
            // throws NullReferenceException.
            UI.PrepareToRelease();
        }
    }
}
