namespace SevenZip;

/// <summary>
/// These delegates live in the SevenZip namespace, so code in that namespace that names Func gets
/// them ahead of System.Func.
/// </summary>
public delegate T Func<T>();

public delegate TResult Func<TArg0, TArg1, TResult>(TArg0 arg0, TArg1 arg1);

public interface ICodeProgress
{
    /// <summary>
    /// Both sizes are reported together, so one callback can show input and output progress side by
    /// side.
    /// </summary>
    void SetProgress(long inSize, long outSize);
}

public interface ISetCoderProperties
{
    /// <summary>
    /// The two arrays are parallel: propIDs[i] names the value held in properties[i].
    /// </summary>
    void SetCoderProperties(CoderPropID[] propIDs, object[] properties);
}

public interface ISetDecoderProperties
{
    void SetDecoderProperties(byte[] properties);
}

public interface IWriteCoderProperties
{
    void WriteCoderProperties(System.IO.Stream outStream);
}

/// <summary>
/// Decodes (or encodes) inStream into outStream. A size of -1 means unknown.
/// </summary>
public interface ICoder
{
    void Code(System.IO.Stream inStream, System.IO.Stream outStream, long inSize, long outSize, ICodeProgress progress);
}

/// <summary>
/// The coder properties that ISetCoderProperties can set.
/// </summary>
public enum CoderPropID
{
    DefaultProp = 0,
    DictionarySize,
    UsedMemorySize,
    Order,
    BlockSize,
    PosStateBits,
    LitContextBits,
    LitPosBits,
    NumFastBytes,
    MatchFinder,
    MatchFinderCycles,
    NumPasses,
    Algorithm,
    NumThreads,
    EndMarker
}
