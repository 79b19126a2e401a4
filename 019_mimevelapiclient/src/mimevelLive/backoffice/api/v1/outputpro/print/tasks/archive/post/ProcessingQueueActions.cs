namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.print.tasks.archive.post
{
    /// <summary>
    /// Defines the ProcessingQueueActions.
    /// </summary>
    public enum ProcessingQueueActions
    {
        /// <summary>
        /// ProcessingQueueActions "None" values is "None".
        /// </summary>
        None = 0,

        /// <summary>
        /// ProcessingQueueActions "Fill" values is "Fill".
        /// </summary>
        Fill = 1,

        /// <summary>
        /// ProcessingQueueActions "GeneratePDFs" values is "GeneratePDFs".
        /// </summary>
        GeneratePDFs = 2,

        /// <summary>
        /// ProcessingQueueActions "Archive" values is "Archive".
        /// </summary>
        Archive = 4,

        /// <summary>
        /// ProcessingQueueActions "Print" values is "Print".
        /// </summary>
        Print = 8
    }
}
