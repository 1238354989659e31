/*
 * Holds the login form's state for a WPF view, checks it and passes it to a login service. The
 * bindings use generated observable properties, and a change handler keeps Port in line with the
 * remote and secure flags. TryLogin calls CheckEntriesBeforeLogin first. That check reports the
 * first problem through the dialog service. If nothing fails, the form values are copied into a
 * LoginData for the service.
 */
using System;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Login.Interfaces;
using PelroVan.WPF.Login.Models;
using SiMon_Common.Interfaces.Services;

namespace PelroVan.WPF.Login.ViewModels
{
    public partial class LoginViewModel : ObservableObject, ILoginViewModel
	{

		#region Fields
		internal readonly ILoginService _LoginService;
		internal readonly ISimonDialogService _DialogService;
		#endregion


		#region ObservableProperties
		[ObservableProperty] private string _HostIdentifier;

		[ObservableProperty] private string _Username;

		[ObservableProperty] private string _Password;

		[ObservableProperty] private bool _IsRemoteConnection = true;

		[ObservableProperty] private bool _RememberPassword = false;

		[ObservableProperty] private bool _ForceRouterConnection = true;

		[ObservableProperty] private bool _IsSecureConnection = true;

		[ObservableProperty] private int _Port = 443;

		/// <summary>
		/// This runs after IsRemoteConnection changes. Going remote on a secure connection selects
		/// 443. Otherwise the port becomes 80 when going remote or when it was 443, so leaving
		/// remote from 443 gives 80, while a local port such as 8080 is kept.
		/// </summary>
		partial void OnIsRemoteConnectionChanged(bool value)
		{
			if (IsSecureConnection & value)
				Port = 443;
			else if (Port == 443 | value)
				Port = 80;
		}

		#endregion


		#region ctor
		public LoginViewModel(ILoginService loginService, ISimonDialogService dialogService)
		{
			_LoginService = loginService;
			_DialogService = dialogService;

			// The backing fields are set directly, so no change notifications are raised during
			// construction.
			_HostIdentifier = "";
			_Username = "";
			_Password = "";
		}
		#endregion


		#region RelayCommand
		[RelayCommand]
		private async Task TryLogin()
		{
			// A failed check has already shown its notification, so the command only stops here.
			if (!CheckEntriesBeforeLogin())
				return;

			LoginData loginData = new LoginData()
			{
				ForceRouterConnection = ForceRouterConnection,
				HostIdentifier = HostIdentifier,
				IsRemoteConnection = IsRemoteConnection,
				Password = Password,
				Port = Port,
				RememberPassword = RememberPassword,
				Username = Username,
				IsSecureConnection = IsSecureConnection
			};
			await _LoginService.TryLoginNewProfile(loginData);
		}

		[RelayCommand]
		private void ClearInput()
		{
			HostIdentifier = "";
			Username = "";
			Password = "";
			IsRemoteConnection = true;
			RememberPassword = false;
			IsSecureConnection = true;
			// Port is set after IsRemoteConnection, whose handler may change it, so the reset
			// always ends on 443. ForceRouterConnection keeps its value.
			Port = 443;
        }
		#endregion


		#region Functions
		/// <summary>
		/// Stops at the first failed check and shows one notification. Port rules apply only to
		/// remote connections, where a secure connection needs 443 and an insecure one needs 80.
		/// </summary>
		private bool CheckEntriesBeforeLogin()
		{
			if (string.IsNullOrEmpty(HostIdentifier))
			{
				_DialogService.SendNotification("Invalid Host identifier", "Host identifier can not be empty");
				return false;
			}
			else if (string.IsNullOrEmpty(Username))
			{
				_DialogService.SendNotification("Invalid Username", "Username can not be empty");
				return false;
			}
			else if (string.IsNullOrEmpty(Password))
			{
				_DialogService.SendNotification("Invalid Password", "Password can not be empty");
				return false;
			}
			else
			{
				if (IsRemoteConnection)
				{
					if (IsSecureConnection && Port != 443)
					{
						_DialogService.SendNotification("Invalid Port", "Secure connection port needs to be 443");
						return false;
					}
					else if (!IsSecureConnection && Port != 80)
					{
						_DialogService.SendNotification("Invalid Port", "Insecure connection port needs to be 80");
						return false;
					}
				}
				return true;
			}
        }
        #endregion

    }
}
