/*
 * Lists the document status values; each member takes its declaration position from 0, so an unset
 * field defaults to PREPARED.
 */
namespace mimevel.apiclient.elreMex
{
    /// <summary>
    /// Defines the DocumentStatusCode
    /// </summary>
    public enum DocumentStatusCode
    {
        PREPARED,
        UNPROCESSED,
        PROCESSED,
        MERGED,
        ADRESS_EXTRACTED,
        WARNING_USER_INTERACTION_REQUIRED,
        BARCODE_COLLECTED,
        ARTICLE_COLLECTED,
        OK,
        USER_DELETED,
        USER_IGNORED,
        IN_DELIVERY,
        COMPLETED,
        USER_CANCELED,
        DELETED,
        SYSTEM_DELETED,
        UNKNOWN,
        // Status names of the newer API version.
        CREATED,
        ACCEPTED_ERROR,
        ERROR_ACCEPTED,
        ERROR_HAS_ERROR,
    }
}
