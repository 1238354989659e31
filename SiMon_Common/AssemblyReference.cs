/*
 * Declares an empty record with no members in the SiMon_Common namespace.
 */
namespace SiMon_Common;

public record AssemblyReference;
