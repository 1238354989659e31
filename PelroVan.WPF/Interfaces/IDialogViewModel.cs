#nullable enable
using System;

namespace PelroVan.WPF.Interfaces
{
    /// <summary>
    /// A dialog view model raises InputCancelled when it is dismissed. The generic form also raises
    /// InputAccepted with the result.
    /// </summary>
    public interface IDialogViewModel
    {
        /// <summary>
        /// Called when the dialog is closed by dismissing it without accepting it.
        /// </summary>
        public event EventHandler? InputCancelled;
    }

    public interface IDialogViewModel<TResult>: IDialogViewModel
    {
        /// <summary>
        /// Called when the dialog is accepted, carrying the result of the dialog.
        /// </summary>
        public event EventHandler<TResult>? InputAccepted;
    }
}
