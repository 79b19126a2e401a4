/*
 * Metadata kinds numbered by position from zero: Title 0 through ModDate 10. msodocexMetadataMax
 * is 11, which equals the number of real kinds, so inserting a member shifts every later value.
 */
namespace garveLin.Net.Tools.WinWordHosting
{
    // ReSharper disable InconsistentNaming
    public enum MSODOCEXMETADATA
    {
        msodocexMetadataTitle = 0,
        msodocexMetadataAuthor,
        msodocexMetadataSubject,
        msodocexMetadataKeywords,
        msodocexMetadataCreator,
        msodocexMetadataProducer,
        msodocexMetadataCategory,
        msodocexMetadataStatus,
        msodocexMetadataComments,
        msodocexMetadataCreationDate,
        msodocexMetadataModDate,
        // Add new above this

        // Max
        msodocexMetadataMax
    }
}
