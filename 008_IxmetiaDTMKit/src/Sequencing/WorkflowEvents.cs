namespace Ixmetia.DTMKit.Sequencing
{
    /// <summary>
    /// Each delegate passes the affected Workflow or Workstep as its only argument.
    /// </summary>
    public delegate void WorkflowDelegate(Workflow workflow);
    public delegate void WorkstepDelegate(Workstep ws);
    /// <summary>
    /// Signalisiert den Sequencer das der aktuelle Workstep abgebrochen werden soll.
    /// In der Regel wegen Fehler/Timeout.
    /// </summary>
    public delegate void WorkstepInterruptedDelegate(Workstep wsCurrent);
}
