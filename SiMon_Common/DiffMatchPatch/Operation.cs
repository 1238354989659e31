/*
 * Lists the three kinds of diff step: deleted text, inserted text, or unchanged text.
 */
namespace DiffMatchPatch;
public enum Operation
{
    DELETE,
    INSERT,
    EQUAL
}
