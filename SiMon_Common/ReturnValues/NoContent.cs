namespace SiMon_Common.ReturnValues {
    /// <summary>
    /// Contains warning messages from operations.
    /// </summary>
    /// <param name="Message"> The rejection/warning message. </param>
    public record NoContent(string Message = "");
}
