namespace PWUpDownload.BusinessObjects
{

    /// <summary>
    /// Enumeration for the ErrorBehaviour Parameter
    /// </summary>
    public enum ErrorBehaviourEnum
    {
        /// <summary>
        /// Processes get canceled and continued with next Node      
        /// </summary>
        CONTINUE = 1,
        /// <summary>
        /// Complete process gets aborted
        /// </summary>
        ABORT = 2

    };

    /// <summary>
    /// Enumeration for ProcessState
    /// </summary>
    public enum NodeState
    {     
        /// <summary>
        /// They process starts within a module - for example a dialog opens or a bind aquires
        /// </summary>
        ACTIVE = 1,
        /// <summary>
        /// That's the start State - nothing happend so far
        /// </summary>
        INACTIVE = 2,

		/// <summary>
		/// Process gets canceled - on Error
		/// </summary>
		ERROR = 3,

		/// <summary>
		/// Process gets  finished without errors
		/// </summary>
		SUCCESS = 4
    };
}
