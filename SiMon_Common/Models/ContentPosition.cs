namespace SiMon_Common.Models {
    /// <summary>
    /// Immutable value type: every property is get-only, so moving content means building a new
    /// instance.
    /// </summary>
    public struct ContentPosition {
        /// <summary>
        /// X Offset in units of percents
        /// </summary>
        public double XOffset { get; }

        /// <summary>
        /// Y Offset in units of percents
        /// </summary>
        public double YOffset { get; }

        /// <summary>
        /// Scale
        /// </summary>
        public double Scale { get; }

        public ContentPosition(double xOffset, double yOffset, double scale) {
            XOffset = xOffset;
            YOffset = yOffset;
            Scale = scale;
        }

        /// <summary>
        /// Default Position, offsets of 50 and a scale of 1 (no bounds scale-up)
        /// </summary>
        public static ContentPosition Default => new ContentPosition(50, 50, 1D);

        /// <summary>
        /// Default prints as "50, 50, 1"; numbers follow the current culture's formatting.
        /// </summary>
        public override string ToString() => $"{XOffset}, {YOffset}, {Scale}";
    }
}
