/*
 * Reports whether configuration issues exist and how many; both values are stored as given and not
 * checked against each other.
 */
namespace SiMon_Common.Messages
{
    using SiMon_Common.Interfaces;

    public class ConfigIssuesMessage : IMessage
    {
        public ConfigIssuesMessage(bool hasIssues, int issueCount)
        {
            this.HasIssues = hasIssues;
            this.IssueCount = issueCount;
        }

        public bool HasIssues { get; }

        public int IssueCount { get; }
    }
}
