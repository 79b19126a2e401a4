namespace mimevel.common.csharp
{
    /// <summary>Two values that belong together, as a class (it may be Nothing).</summary>
    public class Pair<TKey, TValue>
    {
        public TKey Key { get; set; }
        public TValue Value { get; set; }

        public Pair(TKey key, TValue value)
        {
            Key = key;
            Value = value;
        }
    }
}
