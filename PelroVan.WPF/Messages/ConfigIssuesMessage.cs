namespace PelroVan.WPF.Messages
{
	/// <summary>
	/// This message is used to display an indicator for the configuration state. <br />
	/// For instance, sending this message containing an issue count or a flag showing issues could reveal an indicator within the UI.
	/// </summary>
	public class ConfigIssuesMessage : Interfaces.IMessage
	{
		public bool HasIssues { get; }
		public int IssueCount { get; }
		/// <summary>
		/// The flag and the count are set independently. Nothing ties HasIssues to IssueCount being
		/// above zero.
		/// </summary>
		public ConfigIssuesMessage(bool hasIssues, int issueCount)
		{
			this.HasIssues = hasIssues;
			this.IssueCount = issueCount;
		}
	}

}
