namespace SiMon_Common.Messages
{
    using System;

    /// <summary>
    /// Message for switching the contained UC at location home.
    /// </summary>
    public class SwitchViewMessage
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="targetType">viewModel Type of final UserControl</param>
        /// <param name="payload">Optional Payload to pass to the new UserControl</param>
        /// <param name="canNavigateBack">Set to true, to enable the switched UserControl to navigate back to the previous UserControl</param>
        public SwitchViewMessage(Type targetType, object payload = null, bool canNavigateBack = false)
        {
            // The constructor does not check the type. SendSwitchContentMessage does check that it
            // implements IViewModel before sending this message. The payload defaults to null, and
            // back navigation is off unless requested.
            this.TargetType = targetType;
            this.Payload = payload;
            this.CanNavigateBack = canNavigateBack;
        }

        /// <summary>
        /// Type of final UserControl to display
        /// </summary>
        public Type TargetType { get; }

        /// <summary>
        /// Payload object, which can be anything including prefilled values for new ViewModels
        /// </summary>
        public object Payload { get; }

        /// <summary>
        /// Flag, to enable back navigation
        /// </summary>
        public bool CanNavigateBack { get; }
    }
}
