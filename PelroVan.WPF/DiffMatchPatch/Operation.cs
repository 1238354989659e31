/*
 * The kinds of diff step: text deleted, inserted, or unchanged.
 */
namespace DiffMatchPatch
{
    public enum Operation
    {
        DELETE,
        INSERT,
        EQUAL
    }
}
