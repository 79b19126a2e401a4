/*
 * Three states with the implicit values 0, 1 and 2, in declaration order.
 */
namespace OutputPro.Core.Processing
{
    public enum FillStatus
    {
        Initialized,

        Filled,

        PdfsGenerated
    }
}
