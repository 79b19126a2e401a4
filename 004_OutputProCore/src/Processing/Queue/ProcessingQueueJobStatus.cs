/*
 * Status strings for a queue job, each made of a three-digit code, a dash and a name. From 100 to
 * 270, filling, PDF generation, archiving and printing each have a queued, a running and a
 * finished value, and Done closes the run. The 5xx values mark the failure of one step, and 920
 * marks cancellation. Because every value starts with its three-digit code, sorting the strings
 * ordinally also sorts them by code.
 */
namespace OutputPro.Core.Processing.Queue
{
    public class ProcessingQueueJobStatus
    {
        public const string Initialized = "100 - Initialized";

        public const string RtfFillingQueued = "120 - RtfFillingQueued";
        public const string RtfFilling = "125 - RtfFilling";
        public const string RtfFilled = "130 - RtfFilled";
        public const string RtfFillingError = "505 - RtfFillingError";
        public const string PdfGenerationQueued = "200 - PdfGenerationQueued";
        public const string PdfGeneration = "205 - PdfGeneration";
        public const string PdfGenerated = "210 - PdfGenerated";
        public const string PdfGenerationError = "510 - PdfGenerationError";
        public const string ArchivingQueued = "220 - ArchivingQueued";
        public const string Archiving = "225 - Archiving";
        public const string Archived = "230 - Archived";
        public const string ArchivingError = "530 - ArchivingError";
        public const string PrintingQueued = "240 - PrintingQueued";
        public const string Printing = "245 - Printing";
        public const string Printed = "250 - Printed";
        public const string PrintingError = "550 - PrintingError";
        public const string Done = "270 - Done";
        public const string Cancelled = "920 - Cancelled";
    }
}
