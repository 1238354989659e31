using SiMon_Classes;
using PelroVan.WPF.Business;

namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// A central handler for receiving (a potentially big number of) DataKonfig updates.
    /// </summary>
    public interface IDataKonfigPushService
    {
        /// <summary>
        /// Use this function when you have a clsDataKonfig that you want to update in one of the pages in the app, but don't fancy getting the value by yourself.
        /// Call this from anywhere in the app, with a clsDataKonfig parameter and its new object-value, and the IDataKonfigPushService will make sure it gets to where it needs to go.
        /// </summary>
        /// <param name="dataKonfig">clsDataKonfig</param>
        /// <param name="value">object, generally a string</param>
        void PushDataKonfigValue(clsDataKonfig dataKonfig, object value);

        /// <summary>
        /// Use this function when you have a DataKonfig SName that you want to update in one of the pages in the app, but don't fancy getting the value by yourself.
        /// Call this from anywhere in the app, with a DataKonfig SName and its new object-value, and the IDataKonfigPushService will make sure it gets to where it needs to go.
        /// </summary>
        /// <param name="dkSName">DataKonfig SName</param>
        /// <param name="value">object, generally a string</param>
        void PushDataKonfigValue(string dkSName, object value);
    }
}
