/*
 * Declares an empty public Tests class with no members.
 */
namespace SevenZip {
    public class Tests {
    }
}
