/*
 * Message naming the view Type to switch to. It carries an optional payload, null by default,
 * passed along unchanged.
 */
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.Login.Messages;
public class SwitchLoginMenuMessage : IMessage
{
    public Type TargetView { get; }
    public object? AdditionalInfo { get; }

    public SwitchLoginMenuMessage(Type targetView, object? additionalInfo = null)
    {
        this.TargetView = targetView;
        this.AdditionalInfo = additionalInfo;
    }
}
