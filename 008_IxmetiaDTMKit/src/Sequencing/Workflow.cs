namespace Ixmetia.DTMKit.Sequencing
{
    /// <summary>A sequence of worksteps run by the sequencer (WorkflowEvents).</summary>
    public class Workflow
    {
    }

    /// <summary>One step of a workflow.</summary>
    public class Workstep
    {
    }
}
