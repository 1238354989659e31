/*
 * Asks a recipient for a password typed on a numpad, with a switch for showing the input and an
 * optional function for checking the entry.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.Interfaces;
using System;

namespace PelroVan.WPF.Messages.Async;

public class RequestNumpadPasswordMessageAsync : AsyncRequestMessage<RequestNumpadPasswordMessageResults>, IMessage
{
    public bool ShowInput { get; }
    public bool VerifyInput { get; }
    public Func<string, bool>? VerificationFunction { get; }
    public bool ShowPasswordIncorrectMessage { get; }
    public string PasswordIncorrectMessage { get; } = "Password incorrect";

    /// <summary>
    /// Leaves VerifyInput and ShowPasswordIncorrectMessage false and VerificationFunction null, so
    /// no check is requested.
    /// </summary>
    public RequestNumpadPasswordMessageAsync(bool showInput)
    {
        ShowInput = showInput;
    }

    public RequestNumpadPasswordMessageAsync(bool showInput, Func<string, bool> verificationFunction, string passwordIncorrectMessage = "Password incorrect")
    {
        ShowInput = showInput;
        VerifyInput = verificationFunction is not null;
        VerificationFunction = verificationFunction;
        // Passing an empty or whitespace-only text, such as "" or "  ", turns the
        // incorrect-password message off.
        ShowPasswordIncorrectMessage = !string.IsNullOrWhiteSpace(passwordIncorrectMessage);
        PasswordIncorrectMessage = passwordIncorrectMessage;
    }
}
