/*
 * Lists the job status values; with no explicit numbers each member takes its declaration position
 * from 0, so an unset field defaults to UNPROCESSED and JOB_COMPLETED is 13.
 */
namespace mimevel.apiclient.elreMex
{
    /// <summary>
    /// Defines the JobStatusCode
    /// </summary>
    public enum JobStatusCode
    {
        /// <summary>
        /// Moving or inserting a member renumbers every member after it.
        /// </summary>
        UNPROCESSED,
        COMITTED,
        ROLLEDBACK,
        PROCESSING_DOCUMENTS_PREPARE,
        COMPLETED_DOCUMENTS_PREPARE,
        PROCESSING_DOCUMENTS_PROCESS,
        COMPLETED_DOCUMENTS_PROCESS,
        USER_CONFIRMATION_REQUESTED,
        USER_WAIT_FOR_SHOPPING,
        USER_WAIT_FOR_PAYMENT,
        DISTRIBUTION_READY_FOR,
        DISTRIBUTION_COMPLETED,
        BILLING_COMPLETED,
        JOB_COMPLETED,
        ERROR_DOCUMENT,
        ERROR_GENERAL,
        USER_DELETED,
        ERROR_LIMIT_EXCEEDED,
        DOCUMENTS_MERGED,
        SENT_NOTIFICATION,
        BILLING_PROCESSING,
        DISTRIBUTION_PROCESSING,
        UNKNOWN,
        // Status names of the newer API version.
        SYSTEM_SENDING_REQUEST,
        CLOSED,
        DELETED,
        READY_FOR_DISTRIBUTION,
        CREATED,
        GROUPING_RUNNING,
        ORDERING_RUNNING,
        ORDERING_ERROR_TASK_RESTART,
        MAILING_RUNNING,
        CANCELED,
        INVOICE_CREATED,
        INVOICE_EXPORTED,
        PRINTING_RUNNING,
        PRINTING_ERROR_RESTARTED,
    }
}
