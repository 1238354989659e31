namespace SiMon_Common.Messages
{
    using System.Collections.Generic;

    using CommunityToolkit.Mvvm.Messaging.Messages;

    using SiMon_Common.Interfaces;

    /// <summary>
    /// The receiver replies with RequestFilePathMessageResults. For a cancelled picker it can reply
    /// with CancelledResult, which has an empty list.
    /// </summary>
    public class RequestFilePathMessage : RequestMessage<RequestFilePathMessageResults>, IMessage
    {
        /// <summary>
        /// The filter defaults to an empty string and selection to single. A null startupLocation
        /// leaves the starting folder to the receiver.
        /// </summary>
        public RequestFilePathMessage(string fileFilter = "", bool allowMultiSelection = false, string startupLocation = null)
        {
            this.FileFilter = fileFilter;
            this.AllowMultiSelection = allowMultiSelection;
            this.StartupLocation = startupLocation;
        }

        public string FileFilter { get; }

        public bool AllowMultiSelection { get; }

        public string StartupLocation { get; }
    }

    /// <summary>
    /// Results from the File dialog
    /// This includes also a flag, whether the user pressed [cancel] and a list of selected filepaths.
    /// </summary>
    public class RequestFilePathMessageResults
    {
        /// <summary>
        /// Can be used for the "Dialog Cancelled" result
        /// </summary>
        public static RequestFilePathMessageResults CancelledResult => new() { Cancelled = true };

        /// <summary>
        /// Gets a list of filepaths.
        /// </summary>
        public List<string> Filepaths { get; } = new List<string>();

        /// <summary>
        /// Initializes a new instance of the <see cref="RequestFilePathMessageResults"/> class.
        /// Hidden constructor, used for the static cancelodResult
        /// </summary>
        private RequestFilePathMessageResults()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RequestFilePathMessageResults"/> class.
        /// </summary>
        /// <param name="filepath">single filepath</param>
        public RequestFilePathMessageResults(string filepath)
        {
            // Filepaths is created by its initializer before this body runs. The path is added as
            // given, even if it is null or empty.
            this.Filepaths.Add(filepath);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RequestFilePathMessageResults"/> class.
        /// </summary>
        /// <param name="filepaths">List of filepaths</param>
        public RequestFilePathMessageResults(IEnumerable<string> filepaths)
        {
            // A null sequence makes AddRange throw ArgumentNullException. An empty one gives an
            // empty list while Cancelled stays false.
            this.Filepaths.AddRange(filepaths);
        }

        /// <summary>
        /// Gets a value indicating whether the message has been cancelled.
        /// </summary>
        public bool Cancelled { get; private set; }
    }
}
