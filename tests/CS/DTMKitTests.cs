/*
 * Drives the example DTM through a FrameHost that records, in Events, the frame calls it receives.
 * The tests then check the DTM's answers, its parameter XML and the order of those recorded calls.
 * Each test starts its own DTM with Program.StartDtm under its own tag, T1 to T5, so every
 * recorded event names the test that caused it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Ixmetia.DTMKit.Example;
using Jigfdt.COMInterop;
using Jigfdt.Fdt100;
using Xunit;

#pragma warning disable 618
/// <summary>008 DTM kit: the jobs through the example DTM and host, then the rules they rest on.</summary>
public class DTMKitTests
{
    /// <summary>
    /// Every parameter check reads the DTM's whole parameter XML for the empty path and searches it
    /// for a name and value pair.
    /// </summary>
    private static string Params(IDtm dtm) { return ((IDtmParameter)dtm).GetParameters(""); }

    [Fact]
    public void DtmInitialisesAndReportsInformationAndFunctions()
    {
        IDtm dtm = Program.StartDtm(new FrameHost(), "T1");
        Assert.Contains("name=\"Example DTM\"", ((IDtmInformation)dtm).GetInformation());
        Assert.Contains("functionId=\"1\" name=\"Parameter\" enabled=\"1\"", dtm.GetFunctions(""));
    }

    [Fact]
    public void ParameterWindowKeepsAChangedValueAndReportsIt()
    {
        FrameHost host = new FrameHost();
        IDtm dtm = Program.StartDtm(host, "T2");
        string ok = null;
        bool inside = false;
        // The callback works on the open window, and its findings are kept in locals so they can
        // be asserted after RunParameterWindow returns.
        host.RunParameterWindow(dtm, ExampleKernel.ParameterFunctionId, w =>
        {
            // The kit's texts and layout: OK reads "OK" and lies in the window below the value boxes.
            Control b1 = w.Controls.Find("b1", true)[0], box = w.Controls.Find("txtValue", true)[0];
            Rectangle window = w.RectangleToScreen(w.ClientRectangle), button = b1.RectangleToScreen(b1.ClientRectangle);
            ok = b1.Text;
            // In screen coordinates, the OK button has to lie wholly inside the window's client
            // area and start below the bottom edge of the value box.
            inside = window.Contains(button) && button.Top > box.RectangleToScreen(box.ClientRectangle).Bottom;
            Program.TypeValue(w, "OFFSET", "-7");
        });
        Assert.Equal("OK", ok);
        Assert.True(inside);
        Assert.Contains("name=\"OFFSET\" value=\"-7\"", Params(dtm));
        Assert.Contains("OnParameterChanged(T2, <FDT/>)", host.Events);
        // The change has to reach the frame before the DTM asks it to close the window.
        Assert.True(host.Events.IndexOf("OnParameterChanged(T2, <FDT/>)") < host.Events.IndexOf("CloseActiveXControlRequest"));
    }

    [Fact]
    public void SetParametersThenSaveAndReloadKeepTheValues()
    {
        IDtm dtm = Program.StartDtm(new FrameHost(), "T3");
        Assert.Contains("name=\"TAG\" value=\"TT-100\"", Params(dtm));
        // Two variables in one document: TAG takes TT-9 and OFFSET takes 12, both before the save.
        Assert.True(((IDtmParameter)dtm).SetParameters("", "<FDT xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\"><fdt:DtmVariable name=\"TAG\" value=\"TT-9\"/><fdt:DtmVariable name=\"OFFSET\" value=\"12\"/></FDT>"));
        MemoryComStream stream = new MemoryComStream();
        ((UCOMIPersistStreamInit)dtm).Save(stream, true);

        IDtm reloaded = new ExampleDtm();
        reloaded.Config(Program.User);
        // Rewound so that Load reads what Save wrote from its start.
        stream.Stream.Position = 0;
        ((UCOMIPersistStreamInit)reloaded).Load(stream);
        // The new DTM goes through Config, Load and Environment, in that order, before its
        // parameters are read.
        reloaded.Environment("T3", new FrameHost());
        string xml = Params(reloaded);
        Assert.Contains("name=\"TAG\" value=\"TT-9\"", xml);
        Assert.Contains("name=\"OFFSET\" value=\"12\"", xml);
    }

    [Fact]
    public void SetParametersRejectsAValueOfTheWrongType()
    {
        FrameHost host = new FrameHost();
        IDtm dtm = Program.StartDtm(host, "T4");
        // OFFSET cannot take "abc": the call fails and the value stays 0.
        Assert.False(((IDtmParameter)dtm).SetParameters("", "<FDT xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\"><fdt:DtmVariable name=\"OFFSET\" value=\"abc\"/></FDT>"));
        Assert.Contains("name=\"OFFSET\" value=\"0\"", Params(dtm));
        // The last frame call is UnlockDataSet for T4, so the data set is unlocked on the failing
        // path too.
        Assert.Equal("UnlockDataSet(T4)", host.Events[host.Events.Count - 1]);
    }

    [Fact]
    public void ReleaseTellsTheFrameLast()
    {
        FrameHost host = new FrameHost();
        IDtm dtm = Program.StartDtm(host, "T5");
        int before = host.Events.Count;
        Assert.True(dtm.PrepareToRelease());
        // Only the events recorded after the count taken before the call are compared, so
        // PrepareToRelease adds exactly one event, OnPreparedToRelease(T5).
        Assert.Equal(new[] { "OnPreparedToRelease(T5)" }, host.Events.GetRange(before, host.Events.Count - before).ToArray());
    }
}
