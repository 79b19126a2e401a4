/*
 * Bit flags that combine with |. For example, Fill | Print has the value 9.
 */
using System;

namespace OutputPro.Core.Processing.Queue
{
    [Flags]
    public enum ProcessingQueueActions
    {
        None = 0,
        Fill = 1,
        GeneratePDFs = 2,
        Archive = 4,
        Print = 8
    }
}
