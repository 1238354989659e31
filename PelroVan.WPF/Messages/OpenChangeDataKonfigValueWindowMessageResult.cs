/*
 * Reply to the value window request: the data configurations, the new value and whether to push it
 * immediately, or a cancellation.
 */
using SiMon_Classes;
using System.Collections.Generic;

namespace PelroVan.WPF.Messages;

public class OpenChangeDataKonfigValueWindowMessageResult
{
    /// <summary>
    /// Created on each access; DataKonfigs is an empty list rather than null, Value is null and
    /// PushImmediately is false.
    /// </summary>
    public static OpenChangeDataKonfigValueWindowMessageResult CancelledResult => new()
    {
        Cancelled = true
    };

    private OpenChangeDataKonfigValueWindowMessageResult()
    {
        DataKonfigs = [];
    }

    public OpenChangeDataKonfigValueWindowMessageResult(List<clsDataKonfig> dataKonfigs, object? value, bool pushImmediately)
    {
        DataKonfigs = dataKonfigs;
        Value = value;
        PushImmediately = pushImmediately;
    }

    public bool Cancelled { get; private set; }
    public List<clsDataKonfig> DataKonfigs { get; }
    public object? Value { get; }
    public bool PushImmediately { get; }
}
