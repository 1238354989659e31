using System.Collections.Generic;

namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Use this service to get a list of DataKonfigs that are
    /// - "safe to use", generally information DataKonfigs that do not contain sensitive data like passwords that might be displayed to users all happy and bubbly on the frontend.
    /// - "user supplied", DataKonfigs created by some user. Usually means "relevant for display in the UI for structural management of MacroGens".
    /// </summary>
    public interface IDataKonfigVisibilityService
    {
        /// <summary>
        /// Check whether the DataKonfig is "safe to use", generally for display in places where it does not need to be hidden.
        /// </summary>
        /// <param name="dk">The DataKonfig to check</param>
        /// <returns>true, if the DataKonfig is deemed "safe to use"</returns>
        public bool IsDataKonfigSafe(SiMon_Classes.clsDataKonfig dk);
        /// <summary>
        /// Returns all DataKonfigs that are deemed "safe to use". With the current definition this means that these DataKonfigs do not contain sensitive credentials.
        /// </summary>
        /// <returns>List of DataKonfigs that are "safe to use"</returns>
        public List<SiMon_Classes.clsDataKonfig> GetSafeToUseDataKonfigs();
        
        /// <summary>
        /// Check whether the DataKonfig is "user supplied", i.e. was tagged with IsUserCreated by the function supplier.
        /// </summary>
        /// <param name="dk">The DataKonfig to check</param>
        /// <returns>true if the DataKonfig is "user created"</returns>
        public bool IsDataKonfigUserCreated(SiMon_Classes.clsDataKonfig dk);
        /// <summary>
        /// Returns all DataKonfigs that are "user created", for instance by a function supplier for display or statistic functionalities.
        /// </summary>
        /// <returns>List of DataKonfigs that are "user created"</returns>
        public List<SiMon_Classes.clsDataKonfig> GetUserCreatedDataKonfigs();
    }
}
