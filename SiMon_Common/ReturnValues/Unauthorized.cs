namespace SiMon_Common.ReturnValues {
    /// <summary>
    /// 401 Unauthorized - Contains warning messages from operations.
    /// </summary>
    /// <param name="Message"> The rejection/warning message. </param>
    public record Unauthorized(string Message = "");
}
