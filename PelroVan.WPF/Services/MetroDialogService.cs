/*
 * Turns requests sent over a messenger into MahApps Metro dialogs, WPF windows and Windows file or
 * folder pickers shown in one owner window, and offers Send methods that post those requests and
 * turn the replies into result values. A Send method first checks the flag for its message type
 * and then sends a request message. A handler on this class replies, mostly with a task that shows
 * a dialog and completes once the dialog unloads, and the Send method maps that reply to a value,
 * Cancelled or Invalid. Registration state is one flag per message type, changed only under a
 * shared lock, so a repeated register or unregister returns without touching the messenger. The
 * owner window and the ShowAnimations setting are shared by every dialog, so a constructor, Init
 * or InitNoStorage must supply the window before a dialog-showing handler runs.
 */
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.Controls;
using MahApps.Metro.Controls.Dialogs;
using MahApps.Metro.IconPacks;
using Microsoft.Win32;
using OneOf;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using PelroVan.WPF.Controls;
using PelroVan.WPF.Models;
using PelroVan.WPF.ViewModels;
using PelroVan.WPF.Controls.CustomDialogs;
using PelroVan.WPF.Views;
using PelroVan.WPF.Utility;
using PelroVan.WPF.Windows;
using SiMon_Common.Enums;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Media;
using Application = System.Windows.Application;
using OpenFileDialog = Microsoft.Win32.OpenFileDialog;

namespace PelroVan.WPF.Services
{
    /// <summary>
    /// Acts as the messenger recipient in every registration below, because each Register call
    /// passes this instance. Only the Unregister calls made on this same instance remove those
    /// handlers again.
    /// </summary>
    public class MetroDialogService : ISimonDialogService
    {
        /// <summary>
        /// Null when the messenger-only constructor is used. SkipYesNoDialog and
        /// SendYesNoCancelRequest check for that before reading or writing the stored dialog
        /// confirmation setting.
        /// </summary>
        private readonly ILocalStorageService _LocalStorageService;

        /// <summary>
        /// This is both the channel the handlers listen on and the one the Send methods post to.
        /// When this instance's own handlers are registered, its requests are answered by this same
        /// instance.
        /// </summary>
        private readonly IMessenger _Messenger;

        /// <summary>
        /// The currently open window this service should show dialogs in
        /// </summary>
        private MetroWindow _OwnerWindow;

        /// <summary>
        /// Add mutex protection to concurrent handler
        /// </summary>
        private readonly object _RegisterLock = new();

        /// <summary>
        /// Set only at the end of a full RegisterHandler pass and cleared by any Unregister call.
        /// Each flag below covers one message type and is read without the lock by the matching
        /// Send method, which returns its no-handler result while the flag is false.
        /// </summary>
        private bool _AllHandlerRegistered;
        private bool _NotificationHandlerRegistered;
        private bool _RequestLoginHandlerRegistered;
        private bool _RequestPasswordHandlerRegistered;
        private bool _RequestNumpadPasswordHandlerRegistered;
        private bool _UserInputHandlerRegistered;
        private bool _RequestImageSelectionHandlerRegistered;

        private bool _YesNoCancelHandlerRegistered;
        private bool _FilePathRequestHandlerRegistered;
        private bool _DirectoryPathRequestHandlerRegistered;
        private bool _OpenEditorWindowHandlerRegistered;
        private bool _SendValueSelectionHandlerRegistered;
        private bool _SendValueDescriptionTupleSelectionHandlerRegistered;
        private bool _SendGenericSelectionHandlerRegistered;
        private bool _SendSimpleSelectionHandlerRegistered;
        private bool _RequestColorHandlerRegistered;
        private bool _RequestXamlTypeHandlerRegistered;
        private bool _RequestMissingPackagesHandlerRegistered;
        private bool _RequestTriggerHandlerRegistered;
        /// <summary>
        /// This single flag stands for two registrations, the diagram message and the export window
        /// message, which are always added and removed together.
        /// </summary>
        private bool _OpenDataKonfigWindowHandlerRegistered;

        /// <summary>
        /// allowDialogGuard and isUserInterActionService are taken as the callers pass them; this
        /// service shows each dialog as it is requested either way.
        /// </summary>
        public MetroDialogService(ILocalStorageService localStorageService, IMessenger messenger, MetroWindow ownerWindow, bool registerHandler = true,
            bool allowDialogGuard = false, bool isUserInterActionService = false)
        {
            _LocalStorageService = localStorageService;
            _Messenger = messenger;
            // The window given here is used for every dialog until Init or InitNoStorage replaces
            // it.
            _OwnerWindow = ownerWindow;
            // Handlers are registered before the stored settings are read; InitValues is not
            // awaited, so ShowAnimations may still be false when the first dialog opens.
            if (registerHandler) RegisterHandler();
            InitValues();
        }

        /// <summary>
        /// Registers nothing and leaves the owner window null. Init or InitNoStorage has to run
        /// before requests can show dialogs, and ShowAnimations stays false until Init reads the
        /// stored setting.
        /// </summary>
        public MetroDialogService(ILocalStorageService localStorageService, IMessenger messenger)
        {
            _LocalStorageService = localStorageService;
            _Messenger = messenger;
        }

        /// <summary>
        /// Leaves both the owner window and the storage service null and registers no handler.
        /// InitNoStorage sets the window and the handlers without reading storage.
        /// </summary>
        public MetroDialogService(IMessenger messenger)
        {
            _Messenger = messenger;
            // Without a storage service, animations default to on; the other constructors take the
            // stored setting, which defaults to off.
            ShowAnimations = true;
        }

        /// <summary>
        /// The owner is set before registering, so handlers that start right away already have a
        /// window. The stored animation setting is awaited, so, unlike in the first constructor, it
        /// is loaded by the time this task completes.
        /// </summary>
        public async Task Init(MetroWindow window, bool createDialogHandler = true)
        {
            _OwnerWindow = window;
            if (createDialogHandler) RegisterHandler();
            await InitValues();
        }

        /// <summary>
        /// Same as Init without the storage read, so ShowAnimations keeps whatever value it had
        /// before, which is true after the messenger-only constructor.
        /// </summary>
        public void InitNoStorage(MetroWindow window, bool registerHandler = true)
        {
            _OwnerWindow = window;
            if (registerHandler) RegisterHandler();
        }

        private async Task InitValues()
        {
            // Only the stored setting is read, with false as the default when nothing has been
            // stored.
            ShowAnimations = await _LocalStorageService.GetStoredBoolSetting("ShowDialogAnimations", false);
        }

        #region Settings

        /// <summary>
        /// Read each time a custom Metro dialog is shown and passed into the login and password
        /// settings, so a change takes effect with the next dialog. A value set right after the
        /// first constructor can still be overwritten when its unawaited InitValues finishes.
        /// </summary>
        public bool ShowAnimations { get; set; }

        /// <summary>
        /// Username is shown and the remember checkbox is hidden, so only username and password
        /// come back from this dialog.
        /// </summary>
        private static LoginDialogSettings GetLoginDialogSettings(bool animate = false) =>
            new()
            {
                ShouldHideUsername = false,
                RememberCheckBoxVisibility = Visibility.Hidden,
                NegativeButtonVisibility = Visibility.Visible,
                NegativeButtonText = "Cancel",
                AnimateShow = animate,
                AnimateHide = animate
            };

        /// <summary>
        /// The username field is hidden, so this login dialog works as a password prompt that also
        /// reports the remember checkbox.
        /// </summary>
        private static LoginDialogSettings GetPasswordDialogSettings(bool animate = false) =>
            new()
            {
                ShouldHideUsername = true,
                RememberCheckBoxChecked = false,
                RememberCheckBoxText = "Remember password",
                RememberCheckBoxVisibility = Visibility.Visible,
                NegativeButtonVisibility = Visibility.Visible,
                AffirmativeButtonText = "Ok",
                NegativeButtonText = "Cancel",
                AnimateShow = animate,
                AnimateHide = animate
            };

        /// <summary>
        /// No animation flags are set here, so the input dialog uses the MetroDialogSettings
        /// defaults whatever ShowAnimations holds. A null suggestion becomes an empty default text.
        /// </summary>
        private static MetroDialogSettings GetUserInputDialogSettings(string suggestion = "") =>
            new()
            {
                AffirmativeButtonText = "Ok",
                NegativeButtonText = "Cancel",
                DefaultText = suggestion ?? ""
            };
        #endregion

        /// <summary>
        /// Exposes the same messenger this service listens on, so callers can send requests or
        /// toasts on that channel.
        /// </summary>
        public IMessenger GetMessenger()
        {
            return _Messenger;
        }

        /// <summary>
        /// Returned as object, so a caller has to cast it back to a window. It stays null until a
        /// window has been supplied.
        /// </summary>
        public object GetDialogOwner()
        {
            return _OwnerWindow;
        }

        public void RegisterHandler()
        {
            // This unlocked check is only a shortcut; the check repeated inside the lock is the
            // one that stops two threads from registering twice.
            if (_AllHandlerRegistered) return;
            lock (_RegisterLock)
            {
                if (_AllHandlerRegistered) return;
                // Each Register call below takes _RegisterLock again from inside this lock. A C#
                // lock is re-entrant for the thread holding it, so this does not deadlock, and
                // each call skips its type when its own flag is already set.
                RegisterNotificationMessageHandler(HandleNotificationMessage);
                RegisterRequestPasswordMessageHandler(HandleRequestPasswordMessage);
                RegisterRequestNumpadPasswordMessageHandler(HandleRequestNumpadPasswordMessage);
                RegisterRequestLoginMessageHandler(HandleRequestLoginMessage);
                RegisterUserInputMessageHandler(HandleRequestUserInputMessage);
                RegisterYesNoCancelRequestMessageHandler(HandleYesNoCancelMessage);
                RegisterRequestFilePathMessageHandler(HandleRequestFilePathMessage);
                RegisterRequestDirectoryPathMessageHandler(HandleRequestDirectoryPathMessage);
                RegisterOpenCodeEditorMessageHandler(HandleOpenCodeEditorMessage);
                RegisterRequestValueFromSelectionMessageHandler(HandleRequestValueFromSelectionMessage);
                RegisterRequestValueDescriptionTupleFromSelectionMessageHandler(HandleRequestValueDescriptionTupleFromSelectionMessage);
                RegisterRequestSimpleSelectionMessageHandler(HandleRequestSimpleSelectionMessage);
                RegisterRequestGenericSelectionMessageHandler(HandleRequestGenericSelectionMessage);
                RegisterRequestColorMessageHandler(HandleRequestColorMessage);
                RegisterRequestXamlTypeMessageHandler(HandleRequestXamlTypeMessage);
                RegisterMissingPackagesMessageHandler(HandleMissingPackageMessage);
                RegisterRequestTriggerMessageHandler(HandleRequestTriggerMessageAsync);
                RegisterRequestImageSelectionMessageHandler(HandleRequestImageSelectionMessageAsync);
                // Takes no handler argument because both DataKonfig message types are wired to
                // private handlers fixed inside this class.
                RegisterOpenDataKonfigWindowMessageHandler();

                // Set only after every single registration has run; each single Register call
                // keeps its own flag, so calling RegisterHandler after a partial registration only
                // adds the missing handlers.
                _AllHandlerRegistered = true;
            }   
        }

        /// <summary>
        /// Public so a caller can enable just one kind of request, or supply its own handler for
        /// this type. A handler registered this way before RegisterHandler stays in place, because
        /// the flag then makes RegisterHandler skip the type.
        /// </summary>
        public void RegisterRequestColorMessageHandler(MessageHandler<object, RequestColorMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_RequestColorHandlerRegistered) return;
                // The messenger allows only one handler per recipient and message type, so a
                // second Register for the same type would throw; the flag prevents that.
                _Messenger.Register(this, handler);
                _RequestColorHandlerRegistered = true;
            }   
        }

        /// <summary>
        /// The matching Send method checks this same flag, so SendValueSelectionRequest returns its
        /// no-handler result until this has run.
        /// </summary>
        public void RegisterRequestValueFromSelectionMessageHandler(MessageHandler<object, RequestValueFromSelectionMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_SendValueSelectionHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _SendValueSelectionHandlerRegistered = true;
            }   
        }

        public void RegisterRequestSimpleSelectionMessageHandler(MessageHandler<object, RequestSimpleSelectionMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_SendSimpleSelectionHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _SendSimpleSelectionHandlerRegistered = true;
            }   
        }

        public void RegisterRequestGenericSelectionMessageHandler(MessageHandler<object, RequestGenericSelectionMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_SendGenericSelectionHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _SendGenericSelectionHandlerRegistered = true;
            }
        }

        public void RegisterRequestValueDescriptionTupleFromSelectionMessageHandler(MessageHandler<object, RequestValueDescriptionTupleFromSelectionMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_SendValueDescriptionTupleSelectionHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _SendValueDescriptionTupleSelectionHandlerRegistered = true;
            }   
        }

        public void RegisterNotificationMessageHandler(MessageHandler<object, NotificationMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_NotificationHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _NotificationHandlerRegistered = true;
            } 
        }

        public void RegisterRequestPasswordMessageHandler(MessageHandler<object, RequestPasswordMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_RequestPasswordHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _RequestPasswordHandlerRegistered = true;
            }   
        }

        public void RegisterRequestNumpadPasswordMessageHandler(MessageHandler<object, RequestNumpadPasswordMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_RequestNumpadPasswordHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _RequestNumpadPasswordHandlerRegistered = true;
            }   
        }

        public void RegisterRequestLoginMessageHandler(MessageHandler<object, RequestLoginMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_RequestLoginHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _RequestLoginHandlerRegistered = true;
            }
        }

        public void RegisterYesNoCancelRequestMessageHandler(MessageHandler<object, YesNoCancelRequestMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_YesNoCancelHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _YesNoCancelHandlerRegistered = true;
            }   
        }

        public void RegisterUserInputMessageHandler(MessageHandler<object, RequestUserInputMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_UserInputHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _UserInputHandlerRegistered = true;
            } 
        }

        public void RegisterRequestImageSelectionMessageHandler(MessageHandler<object, RequestImageSelectionMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_RequestImageSelectionHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _RequestImageSelectionHandlerRegistered = true;
            } 
        }

        /// <summary>
        /// File and directory requests use plain, not async, messages: their handlers run the
        /// blocking Windows dialog and reply with a finished result before Send returns.
        /// </summary>
        public void RegisterRequestFilePathMessageHandler(MessageHandler<object, RequestFilePathMessage> handler)
        {
            lock (_RegisterLock)
            {
                if (_FilePathRequestHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _FilePathRequestHandlerRegistered = true;
            }   
        }

        public void RegisterRequestDirectoryPathMessageHandler(MessageHandler<object, RequestDirectoryPathMessage> handler)
        {
            lock (_RegisterLock)
            {
                if (_DirectoryPathRequestHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _DirectoryPathRequestHandlerRegistered = true;
            }   
        }

        /// <summary>
        /// The editor message gets no reply; its handler only opens the window.
        /// </summary>
        public void RegisterOpenCodeEditorMessageHandler(MessageHandler<object, OpenTextInEditorWindowMessage> handler)
        {
            lock (_RegisterLock)
            {
                if (_OpenEditorWindowHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _OpenEditorWindowHandlerRegistered = true;
            }   
        }

        public void RegisterRequestXamlTypeMessageHandler(MessageHandler<object, RequestXamlTypeMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_RequestXamlTypeHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _RequestXamlTypeHandlerRegistered = true;
            }   
        }

        public void RegisterMissingPackagesMessageHandler(MessageHandler<object, MissingPackageMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_RequestMissingPackagesHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _RequestMissingPackagesHandlerRegistered = true;
            }
        }

        public void RegisterRequestTriggerMessageHandler(MessageHandler<object, RequestTriggerMessageAsync> handler)
        {
            lock (_RegisterLock)
            {
                if (_RequestTriggerHandlerRegistered) return;
                _Messenger.Register(this, handler);
                _RequestTriggerHandlerRegistered = true;
            }
        }

        /// <summary>
        /// The diagram and the export window of DataKonfigs open on their messages, as the editor
        /// window does.
        /// </summary>
        public void RegisterOpenDataKonfigWindowMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (_OpenDataKonfigWindowHandlerRegistered) return;
                _Messenger.Register<OpenDataKonfigDiagramMessage>(this, HandleOpenDataKonfigDiagramMessage);
                _Messenger.Register<OpenDataKonfigExportWindowMessage>(this, HandleOpenDataKonfigExportWindowMessage);
                _OpenDataKonfigWindowHandlerRegistered = true;
            }
        }

        /// <summary>
        /// Removes both DataKonfig message types at once, matching the single flag set by
        /// RegisterOpenDataKonfigWindowMessageHandler.
        /// </summary>
        public void UnregisterOpenDataKonfigWindowMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_OpenDataKonfigWindowHandlerRegistered) return;
                _Messenger.Unregister<OpenDataKonfigDiagramMessage>(this);
                _Messenger.Unregister<OpenDataKonfigExportWindowMessage>(this);
                _OpenDataKonfigWindowHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterHandler()
        {
            lock (_RegisterLock)
            {
                // Each single Unregister call locks again, which the re-entrant lock allows. Once
                // the list below has run, every flag is false, so a following RegisterHandler adds
                // the full set again.
                if (_NotificationHandlerRegistered) UnregisterNotificationMessageHandler();
                if (_RequestPasswordHandlerRegistered) UnregisterRequestPasswordMessageHandler();
                if (_RequestNumpadPasswordHandlerRegistered) UnregisterRequestNumpadPasswordMessageHandler();
                if (_RequestLoginHandlerRegistered) UnregisterRequestLoginMessageHandler();
                if (_UserInputHandlerRegistered) UnregisterUserInputMessageHandler();
                if (_FilePathRequestHandlerRegistered) UnregisterRequestFilePathMessageHandler();
                if (_DirectoryPathRequestHandlerRegistered) UnregisterRequestDirectoryPathMessageHandler();
                if (_YesNoCancelHandlerRegistered) UnregisterYesNoCancelRequestMessageHandler();
                if (_OpenEditorWindowHandlerRegistered) UnregisterOpenCodeEditorMessageHandler();
                if (_RequestColorHandlerRegistered) UnregisterRequestColorMessageHandler();
                if (_RequestXamlTypeHandlerRegistered) UnregisterRequestXamlTypeMessageHandler();
                if (_RequestMissingPackagesHandlerRegistered) UnregisterMissingPackagesMessageHandler();
                if (_RequestTriggerHandlerRegistered) UnregisterRequestTriggerMessageHandler();
                if (_RequestImageSelectionHandlerRegistered) UnregisterRequestImageSelectionHandler();
                if (_SendGenericSelectionHandlerRegistered) UnregisterGenericSelectionMessageHandler();
                if (_SendSimpleSelectionHandlerRegistered) UnregisterSimpleSelectionMessageHandler();
                if (_OpenDataKonfigWindowHandlerRegistered) UnregisterOpenDataKonfigWindowMessageHandler();
                if (_SendValueSelectionHandlerRegistered) UnregisterRequestValueFromSelectionMessageHandler();
                if (_SendValueDescriptionTupleSelectionHandlerRegistered) UnregisterRequestValueDescriptionTupleFromSelectionMessageHandler();

                // Set here as well so the overall flag is cleared even when none of the single
                // handlers was registered.
                _AllHandlerRegistered = false;
            }
        }

        /// <summary>
        /// Unregister of one message type for this recipient removes only that handler; other types
        /// and other recipients stay registered.
        /// </summary>
        public void UnregisterSimpleSelectionMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_SendSimpleSelectionHandlerRegistered) return;
                _Messenger.Unregister<RequestSimpleSelectionMessageAsync>(this);
                _SendSimpleSelectionHandlerRegistered = false;
                // Clearing the overall flag lets a later RegisterHandler call re-register this one
                // handler while skipping those still registered.
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterGenericSelectionMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_SendGenericSelectionHandlerRegistered) return;
                _Messenger.Unregister<RequestGenericSelectionMessageAsync>(this);
                _SendGenericSelectionHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterRequestValueFromSelectionMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_SendValueSelectionHandlerRegistered) return;
                _Messenger.Unregister<RequestValueFromSelectionMessageAsync>(this);
                _SendValueSelectionHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterRequestValueDescriptionTupleFromSelectionMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_SendValueDescriptionTupleSelectionHandlerRegistered) return;
                _Messenger.Unregister<RequestValueDescriptionTupleFromSelectionMessageAsync>(this);
                _SendValueDescriptionTupleSelectionHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterNotificationMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_NotificationHandlerRegistered) return;
                _Messenger.Unregister<NotificationMessageAsync>(this);
                _NotificationHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterRequestPasswordMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_RequestPasswordHandlerRegistered) return;
                _Messenger.Unregister<RequestPasswordMessageAsync>(this);
                _RequestPasswordHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterRequestNumpadPasswordMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_RequestNumpadPasswordHandlerRegistered) return;
                _Messenger.Unregister<RequestNumpadPasswordMessageAsync>(this);
                _RequestNumpadPasswordHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterRequestLoginMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_RequestLoginHandlerRegistered) return;
                _Messenger.Unregister<RequestLoginMessageAsync>(this);
                _RequestLoginHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterYesNoCancelRequestMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_YesNoCancelHandlerRegistered) return;
                _Messenger.Unregister<YesNoCancelRequestMessageAsync>(this);
                _YesNoCancelHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterUserInputMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_UserInputHandlerRegistered) return;
                _Messenger.Unregister<RequestUserInputMessageAsync>(this);
                _UserInputHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterRequestFilePathMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_FilePathRequestHandlerRegistered) return;
                _Messenger.Unregister<RequestFilePathMessage>(this);
                _FilePathRequestHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterRequestDirectoryPathMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_DirectoryPathRequestHandlerRegistered) return;
                _Messenger.Unregister<RequestDirectoryPathMessage>(this);
                _DirectoryPathRequestHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterOpenCodeEditorMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_OpenEditorWindowHandlerRegistered) return;
                _Messenger.Unregister<OpenTextInEditorWindowMessage>(this);
                _OpenEditorWindowHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterRequestColorMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_RequestColorHandlerRegistered) return;
                _Messenger.Unregister<RequestColorMessageAsync>(this);
                _RequestColorHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
            
        }

        public void UnregisterRequestXamlTypeMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_RequestXamlTypeHandlerRegistered) return;
                _Messenger.Unregister<RequestXamlTypeMessageAsync>(this);
                _RequestXamlTypeHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }  
        }

        public void UnregisterMissingPackagesMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_RequestMissingPackagesHandlerRegistered) return;
                _Messenger.Unregister<MissingPackageMessageAsync>(this);
                _RequestMissingPackagesHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }  
        }

        public void UnregisterRequestTriggerMessageHandler()
        {
            lock (_RegisterLock)
            {
                if (!_RequestTriggerHandlerRegistered) return;
                _Messenger.Unregister<RequestTriggerMessageAsync>(this);
                _RequestTriggerHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public void UnregisterRequestImageSelectionHandler()
        {
            lock (_RegisterLock)
            {
                if (!_RequestImageSelectionHandlerRegistered) return;
                _Messenger.Unregister<RequestImageSelectionMessageAsync>(this);
                _RequestImageSelectionHandlerRegistered = false;
                _AllHandlerRegistered = false;
            }
        }

        public async Task<InputDialogResult> SendUserInputRequest(string message = "", string title = "", string suggestion = "")
        {
            // Sending only returns a result if a handler replies synchronously; without a
            // registered handler, or when no reply arrives, the caller gets Invalid instead of a
            // cancel.
            if (!_UserInputHandlerRegistered) return Invalid.Default;
            // The message type takes the title first while this method takes the message first, so
            // the arguments are swapped here on purpose to match.
            var requestMessage = new RequestUserInputMessageAsync(title, message, suggestion);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                // Response is the task the handler replied with, so awaiting it waits until the
                // input dialog has closed.
                var response = await requestMessage.Response;
                if (response.Cancelled) return Cancelled.Default;
                // An accepted empty text comes back as an empty string, which is distinct from
                // Cancelled.
                return response.Input;
            }

            return Invalid.Default;
        }
          
        public MultipleInputDialogResult SendFilePathRequest(string fileFilter = "", bool allowMultiSelect = false, string? startupLocation = null)
        {
            // Without a handler an empty list is returned rather than Invalid, so callers cannot
            // tell "no handler" from "nothing selected".
            if (!_FilePathRequestHandlerRegistered) return new List<string>();
            // The startup location is passed on unchanged; AskForFilePath later falls back to the
            // desktop when it is blank or points nowhere.
            var requestMessage = new RequestFilePathMessage(fileFilter, allowMultiSelect, startupLocation);
            // The file dialog is modal and replies synchronously, so the response is ready as soon
            // as Send returns and needs no await.
            _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = requestMessage.Response;
                if (response.Cancelled) return Cancelled.Default;
                // Filepaths holds the paths the dialog returned: one entry, or several when
                // multiselect was allowed.
                return response.Filepaths;
            }

            return new List<string>();

        }

        /// <summary>
        /// Mirrors SendFilePathRequest, including the empty list returned when no handler is
        /// registered or no reply arrives.
        /// </summary>
        public MultipleInputDialogResult SendDirectoryPathRequest(bool allowMultiSelect = false, string? startupLocation = null)
        {
            if (!_DirectoryPathRequestHandlerRegistered) return new List<string>();
            var requestMessage = new RequestDirectoryPathMessage(allowMultiSelect, startupLocation);
            _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = requestMessage.Response;
                if (response.Cancelled) return Cancelled.Default;
                // With the built-in handler, this reply is built from the folder dialog's single
                // SelectedPath.
                return response.Filepaths;
            }

            return new List<string>();
        }

        /// <summary>
        /// Unlike most Send methods here, the no-handler case returns an Invalid carrying a reason
        /// text, while a missing reply returns the plain Invalid.Default.
        /// </summary>
        public async Task<InputDialogResult> SendSimpleSelectionRequest(List<string> possibleChoices, string message = "", string title = "")
        {
            if (!_SendSimpleSelectionHandlerRegistered) return new Invalid("No handler registered");
            var requestMessage = new RequestSimpleSelectionMessageAsync(title, message, possibleChoices);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (response.Cancelled) return Cancelled.Default;
                // SelectedValue is the one string picked in AskForSimpleSelectionDialog; a null
                // pick never gets here, because the handler turns it into a cancel.
                return response.SelectedValue;
            }

            return Invalid.Default;
        }

        public async Task<MultipleInputDialogResult> SendValueSelectionRequest(List<string> possibleChoices, List<string>? preselectedChoices = null, bool multipleChoicesAllowed = false, string message = "", string title = "")
        {
            // Without a handler this returns an empty list, while a missing reply after sending
            // returns Invalid.
            if (!_SendValueSelectionHandlerRegistered) return new List<string>();
            // preselectedChoices may be null; it is handed on unchanged to AskForSelectionDialog
            // through the handler.
            var requestMessage = new RequestValueFromSelectionMessageAsync(title, message, possibleChoices, preselectedChoices, multipleChoicesAllowed);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (response.Cancelled) return Cancelled.Default;
                return response.SelectedValues;
            }

            return Invalid.Default;
        }

        /// <summary>
        /// Same shape as SendValueSelectionRequest, but each choice carries a description and there
        /// is no preselection. The reply holds the chosen value and description pairs.
        /// </summary>
        public async Task<MultipleInputTupleDialogResult> SendValueDescriptionTupleSelectionRequest(List<(string value, string description)> possibleChoices, bool multipleChoicesAllowed = false, string message = "", string title = "")
        {
            if (!_SendValueDescriptionTupleSelectionHandlerRegistered) return new List<(string value, string description)>();
            var requestMessage = new RequestValueDescriptionTupleFromSelectionMessageAsync(title, message, possibleChoices, multipleChoicesAllowed);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (response.Cancelled) return Cancelled.Default;
                return response.SelectedValues;
            }

            return Invalid.Default;
        }

        public async Task<ObservableCollection<GenericDialogSelectable>> SendGenericSelectionRequest(ObservableCollection<GenericDialogSelectable> possibleChoices, ObservableCollection<GenericDialogSelectable>? preselectedChoices = null, bool multipleChoicesAllowed = false, string message = "", string title = "")
        {
            // Cancellation, a missing handler and a missing reply all return an empty collection,
            // so an empty result does not mean the user chose nothing.
            if (!_SendGenericSelectionHandlerRegistered) return new ObservableCollection<GenericDialogSelectable>();
            var requestMessage = new RequestGenericSelectionMessageAsync(title, message, possibleChoices, preselectedChoices, multipleChoicesAllowed);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (response.Cancelled) return new ObservableCollection<GenericDialogSelectable>();
                return response.SelectedValues;
            }

            return new ObservableCollection<GenericDialogSelectable>();
        }

        /// <summary>
        /// The preselection is only used when preselectedColor is a WindowsDialogColor, as
        /// HandleRequestColor shows. An accepted color comes back wrapped in a new
        /// WindowsDialogColor.
        /// </summary>
        public async Task<ColorDialogResult> SendColorSelectionRequest(DialogColor preselectedColor, string message = "", string title = "")
        {
            // Like SendSimpleSelectionRequest, this returns an Invalid with a reason when no
            // handler is registered.
            if (!_RequestColorHandlerRegistered) return new Invalid("No handler registered");

            var requestMessage = new RequestColorMessageAsync(title, message, preselectedColor);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (response.Cancelled) return Cancelled.Default;
                return response.SelectedColor;
            }

            return Invalid.Default;
        }

        /// <summary>
        /// Takes no input. Because of the placeholder in HandleRequestXamlType, an accepted reply
        /// can hold an empty name.
        /// </summary>
        public async Task<OneOf<NameAndXamlType, Cancelled, Invalid>> SendXamlTypeSelectionRequest()
        {
            if (!_RequestXamlTypeHandlerRegistered) return Invalid.Default;

            var requestMessage = new RequestXamlTypeMessageAsync();
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (response.Cancelled) return Cancelled.Default;
                return response.SelectedItem;
            }

            return Invalid.Default;
        }

        /// <summary>
        /// True only after the message dialog has been shown and dismissed, because
        /// ShowNotification returns true after awaiting it. False means no handler was registered
        /// or no reply arrived.
        /// </summary>
        public async Task<bool> SendNotification(string title, string message)
        {
            if (!_NotificationHandlerRegistered) return false;
            var requestMessage = new NotificationMessageAsync(title, message);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                return await requestMessage.Response;
            }

            return false;
        }

        public async Task SendToast(string message)
        {
            // A toast is sent to whoever listens, with no registration check and no reply; the
            // method completes as soon as Send returns.
            var requestMessage = new ToastMessage(true, message);
            _Messenger.Send(requestMessage);
            
            await Task.CompletedTask;
        }

        /// <summary>
        /// False only when no handler is registered or no reply arrives. With the built-in handler,
        /// true comes back as soon as the window is open.
        /// </summary>
        public async Task<bool> SendPackagesAreMissing(List<MissingDependency> missingPackages)
        {
            if (!_RequestMissingPackagesHandlerRegistered) return false;
            var requestMessage = new MissingPackageMessageAsync(missingPackages);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                return await requestMessage.Response;
            }

            return false;
        }

        /// <summary>
        /// Built once and shared, so every service instance and every no-answer path returns this
        /// same object.
        /// </summary>
        private static readonly YesNoCancelMessageResults _DefaultYesNoCancelCancelledResult = new(default, false);
        public async Task<YesNoCancelMessageResults> SendYesNoCancelRequest(string title, string message, string messageIdentifier,
            YesNoCancelDialogButtonFocus buttonFocus = YesNoCancelDialogButtonFocus.Yes, bool offerDontAskMeAgain = false, YesNoCancelDialogResult defaultAnswer = default, DialogIconKind iconKind = DialogIconKind.Question)
        {
            // Without a registered handler, and on every other path that gets no usable response,
            // the result is the enum default with DontAskMeAgain false.
            if (!_YesNoCancelHandlerRegistered) return _DefaultYesNoCancelCancelledResult;
            
            // Example: with offerDontAskMeAgain true, the stored flag for messageIdentifier
            // decides. If it is false, the dialog is shown; a Yes with the box checked stores
            // true, and the next call with the same identifier returns defaultAnswer without
            // showing anything. The stored flag therefore replays defaultAnswer, not the Yes that
            // was clicked.
            if (offerDontAskMeAgain)
            {
                var skipDialog = await SkipYesNoDialog(messageIdentifier);
                // When the stored "don't ask again" flag is set, the dialog is skipped and the
                // caller's defaultAnswer is returned with DontAskMeAgain false, so that flag is
                // never written back on this path.
                if (skipDialog) return new YesNoCancelMessageResults(defaultAnswer, false);
            }
            
            // messageIdentifier goes into the request as well as keying the stored flag.
            var requestMessage = new YesNoCancelRequestMessageAsync(title, message, messageIdentifier, buttonFocus, offerDontAskMeAgain, iconKind);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (response == null) return _DefaultYesNoCancelCancelledResult;
                
                // The flag is written whenever the dialog offered the checkbox, including when it
                // was left unchecked, so answering once with it cleared turns a stored skip back
                // off.
                if (offerDontAskMeAgain)
                {
                    // Without a storage service, the checkbox state is returned but not kept, so
                    // the next call shows the dialog again.
                    if(_LocalStorageService != null)
                        await _LocalStorageService.StoreDialogConfirmationSetting(messageIdentifier, response.DontAskMeAgain);
                }

                return response;
            }
            return _DefaultYesNoCancelCancelledResult;
        }

        private async Task<bool> SkipYesNoDialog(string messageIdentifier)
        {
            // The constructor that takes only a messenger leaves the storage service null, so the
            // dialog is then never skipped.
            if (_LocalStorageService == null) return false;
            return await _LocalStorageService.GetStoredDialogConfirmationSetting(messageIdentifier, false);
        }

        /// <summary>
        /// Cancellation, a missing handler and a missing reply all give (null, null), so a non-null
        /// pair means the login dialog was accepted.
        /// </summary>
        public async Task<(string? username, string? password)> SendLoginRequest(string title, string message)
        {
            if (!_RequestLoginHandlerRegistered) return (null, null);

            var requestMessage = new RequestLoginMessageAsync(title, message);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (!response.Cancelled)
                {
                    return (response.Username, response.Password);
                }
            }

            return (null, null);
        }

        /// <summary>
        /// The remember flag is only passed back to the caller; nothing in this method stores the
        /// password or the flag.
        /// </summary>
        public async Task<PasswordDialogResult> SendPasswordRequest(string title, string message)
        {
            if (!_RequestPasswordHandlerRegistered) return Invalid.Default;

            var requestMessage = new RequestPasswordMessageAsync(title, message);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (response.Cancelled) return Cancelled.Default;
                return new PasswordInput(response.Password, response.ShouldRemember);
            }

            return Invalid.Default;
        }

        /// <summary>
        /// Returns null both when no handler is registered and when the prompt is cancelled.
        /// </summary>
        public async Task<string?> SendNumpadPasswordRequest(bool showInput, Func<string, bool>? verificationFunction = null, string passwordIncorrectMessage = "Password incorrect")
        {
            if (!_RequestNumpadPasswordHandlerRegistered) return null;

            // AskForNumpadPasswordAsync hands the verification function and the message text to
            // the dialog, so any checking happens inside the dialog before a reply comes back.
            var requestMessage = new RequestNumpadPasswordMessageAsync(showInput, verificationFunction, passwordIncorrectMessage);
            await _Messenger.Send(requestMessage);

            if (requestMessage.HasReceivedResponse)
            {
                var response = await requestMessage.Response;
                if (!response.Cancelled)
                {
                    return response.Password;
                }
            }
            return null;
        }

        /// <summary>
        /// Null means no handler, no reply or a cancelled dialog. An empty string means the trigger
        /// dialog unloaded without either event, because ShowTriggerDialog starts with that value.
        /// </summary>
        public async Task<string?> SendTriggerSelectionRequest(List<string> availableTrigger)
        {
            if (!_RequestTriggerHandlerRegistered) return null;
            var message = new RequestTriggerMessageAsync(availableTrigger);
            await _Messenger.Send(message);

            if (message.HasReceivedResponse)
            {
                return await message.Response;
            }

            return null;
        }


        public async Task OpenTextInEditorWindow(string title, string message, bool openAsDialogWindow = false, string? dialogIdentifier = null)
        {
            // If no owner window has been set, Owner is null, since the constructor taking only a
            // messenger leaves it null until Init is called.
            var window = new CodeEditorWindow(title, message)
            {
                Owner = _OwnerWindow,
                WindowStartupLocation = WindowStartupLocation.CenterOwner
            };

            // ShowDialog blocks until the editor window closes; Show returns at once and leaves it
            // open beside the owner.
            if (openAsDialogWindow)
            {
                window.ShowDialog();
            }
            else
            {
                window.Show(); 
            }

            await Task.CompletedTask;

        }

        /// <summary>
        /// Both candidate images go into the dialog's view model. Both a null reply and a reply
        /// flagged as cancelled become Cancelled.
        /// </summary>
        public async Task<OneOf<RequestImageSelectionResult, Cancelled, Invalid>> SendImageSelectionRequest(clsBilder cachedImage, clsBilder packageImage)
        {
            if (!_RequestImageSelectionHandlerRegistered) return Invalid.Default;
            var message = new RequestImageSelectionMessageAsync(cachedImage, packageImage);
            
            await _Messenger.Send(message);
            
            if (message.HasReceivedResponse)
            {
                var response = await message.Response;
                if (response == null || response.Cancelled) return Cancelled.Default;
                // An accepted reply is returned as the whole result object, converted into the
                // union return type.
                return response;
            }

            return Invalid.Default;
        }

        #region private AskForXAsync

        /// <summary>
        /// async void is required to match the messenger's handler signature; an exception thrown
        /// here cannot be observed by the sender.
        /// </summary>
        private async void HandleOpenCodeEditorMessage(object r, OpenTextInEditorWindowMessage m)
        {
            // The message carries no dialog identifier, so null is passed for it.
            await OpenTextInEditorWindow(m.WindowTitle, m.EditorText, m.OpenAsDialog, null);
        }

        private void HandleRequestValueFromSelectionMessage(object r, RequestValueFromSelectionMessageAsync m)
        {
            // The reply is the pending task, so the handler returns before the dialog closes and
            // the sender awaits the result through Response.
            m.Reply(HandleRequestValueFromSelection(m));
        }

        private void HandleRequestValueDescriptionTupleFromSelectionMessage(object r, RequestValueDescriptionTupleFromSelectionMessageAsync m)
        {
            m.Reply(HandleRequestValueDescriptionTupleFromSelection(m));
        }

        private void HandleRequestSimpleSelectionMessage(object r, RequestSimpleSelectionMessageAsync m)
        {
            m.Reply(HandleRequestSimpleSelection(m));
        }

        private void HandleRequestGenericSelectionMessage(object r, RequestGenericSelectionMessageAsync m)
        {
            m.Reply(HandleRequestGenericSelection(m));
        }

        /// <summary>
        /// Shows the list selection dialog inside the owner window and resolves with the accepted
        /// list or CancelledResult. The tuple, simple, generic, XAML type, color, image, numpad and
        /// trigger handlers below follow the same pattern: attach, show, wait for unload, detach.
        /// </summary>
        private async Task<RequestValueFromSelectionMessageResults> HandleRequestValueFromSelection(RequestValueFromSelectionMessageAsync m)
        {
            var dialog = new AskForSelectionDialog(m.Title, m.Message, m.SelectableItems, m.PreselectedItems,
                m.MultipleChoicesAllowed);
            // These locals are captured by the event lambdas, written when the user acts, and read
            // only after the unload wait has ended.
            bool wasCancelled = false;
            List<string>? resultSelection = null;

            // The accept and cancel handlers only hide the dialog; WaitUntilUnloadedAsync then
            // resumes this method once it is gone.
            async Task HideDialogAsync()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, dialog);
            }

            // An async lambda on an EventHandler is async void, so a failure while hiding the
            // dialog cannot be caught by the code that raised the event.
            EventHandler cancelledEventHandler = async (_, _) =>
            {
                wasCancelled = true;
                await HideDialogAsync();
            };
            // e is the accepted list. It is stored before hiding so the value is already in place
            // when WaitUntilUnloadedAsync lets the method go on.
            EventHandler<List<string>> acceptedEventHandler = async (_, e) =>
            {
                wasCancelled = false;
                resultSelection = e;
                await HideDialogAsync();
            };

            try
            {

                dialog.InputAccepted += acceptedEventHandler;
                dialog.InputCancelled += cancelledEventHandler;

                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, dialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                // Awaiting the unload rather than the show call keeps the method waiting until the
                // user has closed the dialog.
                await dialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                // Detaching in finally keeps the handlers and their captured locals from outliving
                // the dialog, even when showing it throws.
                dialog.InputAccepted -= acceptedEventHandler;
                dialog.InputCancelled -= cancelledEventHandler;
            }

            // A null selection is treated the same as a cancel.
            if (!wasCancelled && resultSelection != null)
            {
                return new RequestValueFromSelectionMessageResults(resultSelection);
            }

            return RequestValueFromSelectionMessageResults.CancelledResult;
        }

        /// <summary>
        /// Same flow as HandleRequestValueFromSelection, with value and description pairs and no
        /// preselection; a null accepted list counts as cancelled.
        /// </summary>
        private async Task<RequestValueDescriptionTupleFromSelectionMessageResults> HandleRequestValueDescriptionTupleFromSelection(RequestValueDescriptionTupleFromSelectionMessageAsync m)
        {
            var dialog = new AskForTupleSelectionDialog(m.Title, m.Message, m.SelectableItems,
                m.MultipleChoicesAllowed);
            bool wasCancelled = false;
            List<(string value, string description)>? resultSelection = null;

            async Task HideDialogAsync()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, dialog);
            }

            EventHandler cancelledEventHandler = async (_, _) =>
            {
                wasCancelled = true;
                await HideDialogAsync();
            };
            EventHandler<List<(string value, string description)>> acceptedEventHandler = async (_, e) =>
            {
                wasCancelled = false;
                resultSelection = e;
                await HideDialogAsync();
            };

            try
            {

                dialog.InputAccepted += acceptedEventHandler;
                dialog.InputCancelled += cancelledEventHandler;

                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, dialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                await dialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                dialog.InputAccepted -= acceptedEventHandler;
                dialog.InputCancelled -= cancelledEventHandler;
            }

            if (!wasCancelled && resultSelection != null)
            {
                return new RequestValueDescriptionTupleFromSelectionMessageResults(resultSelection);
            }

            return RequestValueDescriptionTupleFromSelectionMessageResults.CancelledResult;
        }

        /// <summary>
        /// Same flow with a single string as the result; a null accepted string counts as
        /// cancelled.
        /// </summary>
        private async Task<RequestSimpleSelectionMessageResults> HandleRequestSimpleSelection(RequestSimpleSelectionMessageAsync m)
        {
            var dialog = new AskForSimpleSelectionDialog(m.Title, m.Message, m.SelectableItems);
            bool wasCancelled = false;
            string? result = null;

            async Task HideDialogAsync()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, dialog);
            }

            EventHandler cancelledEventHandler = async (_, _) =>
            {
                wasCancelled = true;
                await HideDialogAsync();
            };
            EventHandler<string> acceptedEventHandler = async (_, e) =>
            {
                wasCancelled = false;
                result = e;
                await HideDialogAsync();
            };

            try
            {

                dialog.InputAccepted += acceptedEventHandler;
                dialog.InputCancelled += cancelledEventHandler;

                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, dialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                await dialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                dialog.InputAccepted -= acceptedEventHandler;
                dialog.InputCancelled -= cancelledEventHandler;
            }

            if (!wasCancelled && result != null)
            {
                return new RequestSimpleSelectionMessageResults(result);
            }

            return RequestSimpleSelectionMessageResults.CancelledResult;
        }

        private async Task<RequestGenericSelectionMessageResults> HandleRequestGenericSelection(RequestGenericSelectionMessageAsync m)
        {
            // This dialog takes the items first and the title and message after them, unlike the
            // other selection dialogs.
            var dialog = new AskForGenericSelectionDialog(m.SelectableItems, m.Title, m.Message, m.PreselectedItems, m.MultipleChoicesAllowed);
            bool wasCancelled = false;
            ObservableCollection<GenericDialogSelectable>? resultSelection = null;

            async Task HideDialogAsync()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, dialog);
            }

            EventHandler cancelledEventHandler = async (_, _) =>
            {
                wasCancelled = true;
                await HideDialogAsync();
            };
            EventHandler<ObservableCollection<GenericDialogSelectable>> acceptedEventHandler = async (_, e) =>
            {
                wasCancelled = false;
                resultSelection = e;
                await HideDialogAsync();
            };

            try
            {

                dialog.InputAccepted += acceptedEventHandler;
                dialog.InputCancelled += cancelledEventHandler;

                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, dialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                await dialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                dialog.InputAccepted -= acceptedEventHandler;
                dialog.InputCancelled -= cancelledEventHandler;
            }

            if (!wasCancelled && resultSelection != null)
            {
                return new RequestGenericSelectionMessageResults(resultSelection);
            }

            return RequestGenericSelectionMessageResults.CancelledResult;
        }

        private void HandleRequestXamlTypeMessage(object r, RequestXamlTypeMessageAsync m)
        {
            m.Reply(HandleRequestXamlType(m));
        }


        /// <summary>
        /// Same flow, but only the cancel flag decides the outcome, since the placeholder below
        /// keeps the selection non-null on every path.
        /// </summary>
        private async Task<RequestXamlTypeMessageResult> HandleRequestXamlType(RequestXamlTypeMessageAsync m)
        {
            var dialog = new SelectSchemaTypeDialog();
            bool wasCancelled = false;
            // This placeholder is returned whenever the dialog closes without raising
            // InputCancelled, so a dialog that unloads some other way still reports an empty name
            // with UserControl as an accepted choice.
            var resultSelection = new NameAndXamlType("", XamlType.UserControl);

            async Task HideDialogAsync()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, dialog);
            }

            EventHandler cancelledEventHandler = async (_, _) =>
            {
                wasCancelled = true;
                await HideDialogAsync();
            };

            EventHandler<NameAndXamlType> acceptedEventHandler = async (_, e) =>
            {
                wasCancelled = false;
                resultSelection = e;
                await HideDialogAsync();
            };

            try
            {
                dialog.InputAccepted += acceptedEventHandler;
                dialog.InputCancelled += cancelledEventHandler;

                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, dialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                await dialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                dialog.InputAccepted -= acceptedEventHandler;
                dialog.InputCancelled -= cancelledEventHandler;
            }

            if (!wasCancelled)
            {
                return new RequestXamlTypeMessageResult(resultSelection);
            }

            return RequestXamlTypeMessageResult.CancelledResult;
        }

        private void HandleRequestColorMessage(object r, RequestColorMessageAsync m)
        {
            m.Reply(HandleRequestColor(m));
        }

        private async Task<RequestColorMessageResult> HandleRequestColor(RequestColorMessageAsync m)
        {
            bool wasCancelled = false;
            // Transparent serves both as the fallback preselection and as the result when the
            // dialog unloads without an accept or cancel event, which then reports Transparent as
            // the chosen color.
            var resultSelection = System.Windows.Media.Colors.Transparent;
            var preselectedColor = System.Windows.Media.Colors.Transparent;
            // Only a WindowsDialogColor carries a WPF color; any other DialogColor falls back to
            // Transparent as the preselection.
            if (m.PreselectedColor is WindowsDialogColor windowsDialogColor) preselectedColor = windowsDialogColor.GetColor();
            var dialog = new ColorPickerDialog("Select color", "Select color", preselectedColor);

            async Task HideDialogAsync()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, dialog);
            }

            EventHandler cancelledEventHandler = async (_, _) =>
            {
                wasCancelled = true;
                await HideDialogAsync();
            };

            EventHandler<System.Windows.Media.Color> acceptedEventHandler = async (_, e) =>
            {
                wasCancelled = false;
                resultSelection = e;
                await HideDialogAsync();
            };

            try
            {
                dialog.InputAccepted += acceptedEventHandler;
                dialog.InputCancelled += cancelledEventHandler;

                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, dialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                await dialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                dialog.InputAccepted -= acceptedEventHandler;
                dialog.InputCancelled -= cancelledEventHandler;
            }

            if (!wasCancelled)
            {
                // The WPF color is wrapped in WindowsDialogColor so the sender gets the shared
                // DialogColor type back.
                return new RequestColorMessageResult(new WindowsDialogColor(resultSelection));
            }

            return RequestColorMessageResult.CancelledResult;
        }  

        private void HandleRequestImageSelectionMessageAsync(object a, RequestImageSelectionMessageAsync m)
        {
            m.Reply(HandleRequestImageSelection(m));
        }

        /// <summary>
        /// Builds a MahApps CustomDialog around a SelectImageView instead of using a dedicated
        /// dialog class, then waits for it to unload like the other handlers.
        /// </summary>
        private async Task<RequestImageSelectionResult> HandleRequestImageSelection(RequestImageSelectionMessageAsync m)
        {
            var dialog = new CustomDialog();
            bool wasCancelled = false;
            RequestImageSelectionResult? resultSelection = null;

            async Task HideDialogAsync()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, dialog);
            }

            // The view model gets both candidate images from the request, and the view reaches
            // them through its DataContext.
            var dialogViewModel = new SelectImageViewModel();
            dialogViewModel.CachedImage = m.CachedImage;
            dialogViewModel.PackageImage = m.PackageImage;

            dialog.Content = new SelectImageView
            {
                DataContext = dialogViewModel
            };

            EventHandler cancelledEventHandler = async (_, _) =>
            {
                wasCancelled = true;
                await HideDialogAsync();
            };
            EventHandler<RequestImageSelectionResult> acceptedEventHandler = async (_, e) =>
            {
                wasCancelled = false;
                resultSelection = e;
                await HideDialogAsync();
            };

            try
            {
                // Here the events come from the view model rather than the dialog, because the
                // dialog content is a plain view bound to it.
                dialogViewModel.InputAccepted += acceptedEventHandler;
                dialogViewModel.InputCancelled += cancelledEventHandler;
                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, dialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                await dialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                dialogViewModel.InputAccepted -= acceptedEventHandler;
                dialogViewModel.InputCancelled -= cancelledEventHandler;
               
            }

            // Unlike the other selection handlers, this does not check for a null selection, so a
            // dialog that unloads without raising either event returns null rather than a
            // cancelled result.
            if (!wasCancelled)
            {
                return resultSelection;
            }

            // Null stands for cancellation here; SendImageSelectionRequest maps a null response to
            // Cancelled.
            return null;
        }

        private void HandleNotificationMessage(object r, NotificationMessageAsync m)
        {
            try
            {
                // A notification that already carries a reply is left alone, because replying a
                // second time to the same request message would fail; the catch keeps a fault in
                // one notification from escaping into the messenger's dispatch.
                if (m.HasReceivedResponse) return;
                m.Reply(ShowNotification(m));
            }
            catch (Exception e)
            {
                Trace.TraceError(e.ToString());
            }

        }

        /// <summary>
        /// ShowMessageAsync completes when the user closes the message dialog. Its button result is
        /// not used, and true is returned.
        /// </summary>
        private async Task<bool> ShowNotification(NotificationMessageAsync m)
        {
            var title = m.Title;
            var message = m.Message;

            // Metro dialogs can only open in a visible window, so the owner window is restored
            // before the message is shown.
            BringOwnerWindowIntoView();

            await DialogManager.ShowMessageAsync(_OwnerWindow, title, message);
            return true;
        }

        private void HandleRequestPasswordMessage(object r, RequestPasswordMessageAsync m)
        {
            m.Reply(AskForPasswordAsync(m));
        }

        /// <summary>
        /// Uses the MahApps login dialog in password mode. ShowLoginAsync returns null when the
        /// negative button closes it, and that null becomes CancelledResult.
        /// </summary>
        private async Task<RequestPasswordMessageResults> AskForPasswordAsync(RequestPasswordMessageAsync m)
        {
            var title = m.Title;
            var message = m.Message;

            BringOwnerWindowIntoView();
            var resultData = await DialogManager.ShowLoginAsync(_OwnerWindow, title, message, GetPasswordDialogSettings(ShowAnimations));
            if (resultData != null)
            {
                var password = resultData.Password;
                var remember = resultData.ShouldRemember;
                return new RequestPasswordMessageResults(password, remember);
            }
            else
            {
                return RequestPasswordMessageResults.CancelledResult;
            }
        }

        private void HandleRequestNumpadPasswordMessage(object r, RequestNumpadPasswordMessageAsync m)
        {
            m.Reply(AskForNumpadPasswordAsync(m));
        }

        /// <summary>
        /// Follows the attach, show and unload pattern; a null password after an accept is treated
        /// as a cancel.
        /// </summary>
        private async Task<RequestNumpadPasswordMessageResults> AskForNumpadPasswordAsync(RequestNumpadPasswordMessageAsync m)
        {
            var numpadDialog = new NumpadPasswordDialog();
            bool wasCancelled = false;
            string? resultPassword = null;

            async Task HideDialogAsync()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, numpadDialog);
            }

            EventHandler cancelledEventHandler = async (_, _) =>
            {
                wasCancelled = true;
                await HideDialogAsync();
            };
            EventHandler<string> acceptedEventHandler = async (_, e) =>
            {
                wasCancelled = false;
                resultPassword = e;
                await HideDialogAsync();
            };

            // All numpad settings are copied from the request before the dialog is shown.
            numpadDialog.ShowInput = m.ShowInput;
            // The numpad dialog checks input against the caller's function before raising
            // InputAccepted, so the result returned to the caller was already verified when a
            // function was given.
            numpadDialog.VertificationFunction = m.VerificationFunction;
            numpadDialog.VerifyInput = m.VerifyInput;
            numpadDialog.ShowPasswordIncorrectMessage = m.ShowPasswordIncorrectMessage;
            numpadDialog.PasswordIncorrectMessage = m.PasswordIncorrectMessage;

            try
            {
                numpadDialog.InputAccepted += acceptedEventHandler;
                numpadDialog.InputCancelled += cancelledEventHandler;

                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, numpadDialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                await numpadDialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                numpadDialog.InputAccepted -= acceptedEventHandler;
                numpadDialog.InputCancelled -= cancelledEventHandler;
            }

            if (!wasCancelled && resultPassword != null)
            {
                return new RequestNumpadPasswordMessageResults(resultPassword);
            }

            return RequestNumpadPasswordMessageResults.CancelledResult;
        }

        private void HandleRequestLoginMessage(object r, RequestLoginMessageAsync m)
        {
            m.Reply(AskForLoginAsync(m));
        }

        /// <summary>
        /// Same as AskForPasswordAsync but with the username field visible. The remember checkbox
        /// is hidden, so its value is not read.
        /// </summary>
        private async Task<RequestLoginMessageResults> AskForLoginAsync(RequestLoginMessageAsync m)
        {
            var title = m.Title;
            var message = m.Message;

            // Unlike the other prompts, this one does not bring the owner window into view first.
            var resultData = await DialogManager.ShowLoginAsync(_OwnerWindow, title, message, GetLoginDialogSettings(ShowAnimations));
            if (resultData != null)
            {
                var username = resultData.Username;
                var password = resultData.Password;
                return new RequestLoginMessageResults(username, password);
            }
            else
            {
                return RequestLoginMessageResults.CancelledResult;
            }
        }

        private void HandleRequestUserInputMessage(object r, RequestUserInputMessageAsync m)
        {
            m.Reply(AskForInputAsync(m));
        }

        private async Task<RequestUserInputMessageResults> AskForInputAsync(RequestUserInputMessageAsync m)
        {
            var title = m.Title;
            var message = m.Message;
            var suggestion = m.Suggestion;

            //Dialog can only be opened in visible windows
            BringOwnerWindowIntoView();
            // ShowInputAsync returns null on cancel and the typed text, possibly empty, on accept.
            var resultData = await DialogManager.ShowInputAsync(_OwnerWindow, title, message, GetUserInputDialogSettings(suggestion));
            if (resultData != null)
            {
                return new RequestUserInputMessageResults(resultData);
            }
            else
            {
                return RequestUserInputMessageResults.CancelledResult;
            }
        }

        private void HandleRequestFilePathMessage(object r, RequestFilePathMessage m)
        {
            m.Reply(AskForFilePath(m));
        }

        /// <summary>
        /// Runs synchronously: the standard open-file dialog blocks until it is closed, and the
        /// result goes straight back as the reply.
        /// </summary>
        private RequestFilePathMessageResults AskForFilePath(RequestFilePathMessage m)
        {
            // A blank filter becomes an empty string, which the file dialog treats as no filter.
            var fileFilter = string.IsNullOrWhiteSpace(m.FileFilter) ? "" : m.FileFilter;

            // With CheckFileExists and CheckPathExists set, the dialog itself rejects names that
            // do not exist, so only existing files are returned.
            var openFileDialog = new OpenFileDialog
            {
                Title = "Select file to upload",
                CheckPathExists = true,
                CheckFileExists = true,
                Filter = fileFilter,
                Multiselect = m.AllowMultiSelection
            };

            var defaultDesktopLocation = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
            openFileDialog.InitialDirectory = TryGetDialogStartupLocation(m.StartupLocation, defaultDesktopLocation);

            // ShowDialog returns a nullable bool, and only true counts as a choice; false and null
            // both become CancelledResult.
            if (openFileDialog.ShowDialog() == true)
            {
                // FileNames holds all chosen paths when multiselect is on, and a single entry
                // otherwise.
                return new RequestFilePathMessageResults(openFileDialog.FileNames);
            }

            return RequestFilePathMessageResults.CancelledResult;
        }

        private void HandleRequestDirectoryPathMessage(object r, RequestDirectoryPathMessage m)
        {
            m.Reply(AskForDirectoryPath(m));
        }

        private RequestDirectoryPathMessageResults AskForDirectoryPath(RequestDirectoryPathMessage m)
        {
            // The Windows Forms folder dialog is disposable, so the using declaration releases it
            // when the method ends.
            using var fbd = new FolderBrowserDialog();
            fbd.Description = "Select directory";
            // AutoUpgradeEnabled lets the folder dialog use the newer Windows folder picker where
            // the system offers it.
            fbd.AutoUpgradeEnabled = true;

            var defaultDesktopLocation = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
            fbd.InitialDirectory = TryGetDialogStartupLocation(m.StartupLocation, defaultDesktopLocation);

            var result = fbd.ShowDialog();

            // Only OK yields a path; Cancel and every other dialog result become CancelledResult.
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                return new RequestDirectoryPathMessageResults(fbd.SelectedPath);
            }

            return RequestDirectoryPathMessageResults.CancelledResult;

        }
        private void HandleYesNoCancelMessage(object r, YesNoCancelRequestMessageAsync m)
        {
            m.Reply(AskForYesNoCancelAsync(m));
        }

        /// <summary>
        /// Shows the custom yes/no/cancel dialog and records the picked button along with the state
        /// of its don't-ask-again box. Both are returned once the dialog unloads.
        /// </summary>
        private async Task<YesNoCancelMessageResults> AskForYesNoCancelAsync(YesNoCancelRequestMessageAsync m)
        {

            BringOwnerWindowIntoView();
            // If the dialog unloads without raising DialogResultSelected, the result stays at the
            // enum's default value and "don't ask again" stays false.
            var result = default(YesNoCancelDialogResult);
            bool dontAskMeAgain = false;
            var iconkind = TranslateDialogIconKind(m.IconKind);
            var yesNoDialog = new YesNoCancelDontAskAgainDialog(m.Title, m.Message, m.ButtonFocus, m.ShowDontAskMeAgain){IconKind = iconkind};
            // DontAskMeAgain is read at the moment a button is picked, before the dialog is hidden
            // and unloaded.
            async void DialogResultHandler(object? _, YesNoCancelDialogResult e)
            {
                result = e;
                dontAskMeAgain = yesNoDialog.DontAskMeAgain;
                await HideDialog();
            }

            try
            {
                yesNoDialog.DialogResultSelected += DialogResultHandler;
                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, yesNoDialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                await yesNoDialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                yesNoDialog.DialogResultSelected -= DialogResultHandler;
            }
            // Every run of the dialog produces a result object, even one where no button was
            // picked, so the caller's null check only guards against responses from other
            // handlers.
            return new YesNoCancelMessageResults(result, dontAskMeAgain);

            // Declared after the return statement; as a local function it can still be called from
            // DialogResultHandler above.
            async Task HideDialog()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, yesNoDialog);
            }
        }

        /// <summary>
        /// Hands the mapping to IconKindTranslator, turning the shared DialogIconKind into the Fork
        /// Awesome icon kind that the dialog displays.
        /// </summary>
        private static MahApps.Metro.IconPacks.PackIconForkAwesomeKind TranslateDialogIconKind(DialogIconKind dialogIconKind)
        {
            return IconKindTranslator.ToForkAwesome(dialogIconKind);
        }


        private void HandleMissingPackageMessage(object r, MissingPackageMessageAsync m)
        {
            m.Reply(ShowMissingPackages(m));
        }

        private async Task<bool> ShowMissingPackages(MissingPackageMessageAsync m)
        {
            // No Owner is set on this window, unlike on the DataKonfig windows further down.
            var window = new MissingDependenciesWindow(m.MissingPackages);
            // The window is shown modeless and true is returned at once, so the sender's awaited
            // result only confirms the window was opened, not that the user dealt with the missing
            // packages.
            window.Show();
            await Task.CompletedTask;
            return true;
        }

        /// <summary>
        /// The windows are shown modeless beside the owner and log through Trace; the reply only
        /// confirms that the window was opened.
        /// </summary>
        private void HandleOpenDataKonfigDiagramMessage(object r, OpenDataKonfigDiagramMessage m)
        {
            // Setting Owner keeps the window above the owner and closes it along with the owner;
            // when the owner is null, the window is unowned.
            new DataKonfigDiagramWindow(m.Cache, m.DataKonfigs, new TraceLogger()) { Owner = _OwnerWindow }.Show();
            m.Reply(DialogResultType.Accept);
        }

        private void HandleOpenDataKonfigExportWindowMessage(object r, OpenDataKonfigExportWindowMessage m)
        {
            // This service instance goes to the export window together with a trace logger.
            new ExportDataKonfigsWindow(m.Cache, m.DataKonfigs, this, new TraceLogger()) { Owner = _OwnerWindow }.Show();
            m.Reply(DialogResultType.Accept);
        }

        private void HandleRequestTriggerMessageAsync(object r, RequestTriggerMessageAsync m)
        {
            m.Reply(ShowTriggerDialog(m.AvailableTrigger));
        }

        private async Task<string> ShowTriggerDialog(List<string> availableTrigger)
        {
            // Send is given as the button that gets the initial focus.
            var dialog = new SelectMacroTriggerDialog(availableTrigger, SelectMacroTriggerDialogButtonFocus.Send);
            var result = "";

            async Task HideDialog()
            {
                await DialogManager.HideMetroDialogAsync(_OwnerWindow, dialog);
            }

            // These local async void handlers match the dialog's event signatures. Each writes
            // result before hiding, so the value is set by the time the unload wait ends.
            async void DialogInputAccepted(object? _, string e)
            {
                result = e;
                await HideDialog();
            }

            async void DialogInputCancelled(object? _, EventArgs e)
            {
                // A cancel turns the result into null rather than the empty string it starts as,
                // so the caller can tell a cancel from an accepted empty value; if the dialog
                // unloads without either event, the empty string is returned.
                result = null;
                await HideDialog();
            }

            try
            {
                dialog.InputAccepted += DialogInputAccepted;
                dialog.InputCancelled += DialogInputCancelled;

                await DialogManager.ShowMetroDialogAsync(_OwnerWindow, dialog, new MetroDialogSettings() { AnimateHide = ShowAnimations, AnimateShow = ShowAnimations });
                await dialog.WaitUntilUnloadedAsync();
            }
            finally
            {
                dialog.InputAccepted -= DialogInputAccepted;
                dialog.InputCancelled -= DialogInputCancelled;
            }

            return result;
        }
        #endregion

        #region Helper

        /// <summary>
        /// Checks the owner window and if needed switches it back into a visible state.
        /// </summary>
        private void BringOwnerWindowIntoView()
        {
            try
            {
                // Null when the service was built with only a messenger and never initialised; the
                // dialog call that follows then has no window to show in.
                if (_OwnerWindow == null) return;

                if (!_OwnerWindow.IsVisible)
                {
                    _OwnerWindow.Show();
                }

                if (_OwnerWindow.WindowState == WindowState.Minimized)
                {
                    // A minimized window has to be restored as well as shown, since the dialog
                    // overlay needs a visible client area.
                    _OwnerWindow.WindowState = WindowState.Normal;
                }

                // Activate brings the window to the foreground, so the dialog overlay appears in
                // front of other windows.
                _OwnerWindow.Activate();
            }
            catch (Exception exception)
            {
                // Failing to restore the window is only logged, so the dialog call that follows
                // still gets its chance to open.
                Trace.TraceError(exception.ToString());
            }
        }

        private string TryGetDialogStartupLocation(string? dialogStartupValue, string defaultValue)
        {
            // A path to an existing file is reduced to its directory, and a path that no longer
            // exists falls back to the default, so the dialog never opens at a missing location;
            // for example, C:\Data\log.txt becomes C:\Data.
            if (string.IsNullOrWhiteSpace(dialogStartupValue)) return defaultValue;
            if (Directory.Exists(dialogStartupValue)) return dialogStartupValue;
            if (File.Exists(dialogStartupValue))
            {
                // GetDirectoryName drops the file name; for a file in a drive root, such as
                // C:\log.txt, it returns C:\.
                return Path.GetDirectoryName(dialogStartupValue);
            }
            return defaultValue;
        }
        #endregion
    }
}
