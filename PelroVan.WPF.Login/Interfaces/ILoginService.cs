/*
 * Contract for asynchronous login, either from newly entered login data or from an existing user
 * profile.
 */
using System.Threading.Tasks;
using SiMon_Classes;
using PelroVan.WPF.Login.Models;

namespace PelroVan.WPF.Login.Interfaces;

public interface ILoginService {
    Task TryLoginNewProfile(LoginData loginData);
    Task TryLoginProfile(clsUserProfile profile);
}
