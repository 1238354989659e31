/*
 * IMessenger helpers that build and send a SwitchViewMessage only after checking that the target
 * type implements IViewModel.
 */
namespace SiMon_Common.Messages
{
    using System;

    using CommunityToolkit.Mvvm.Messaging;

    using SiMon_Common.ViewModels;

    public static class SwitchViewMessageExtensions
    {
        /// <summary>
        /// The generic form passes typeof(T) to the Type overload, so the same check applies.
        /// </summary>
        public static void SendSwitchContentMessage<T>(this IMessenger messenger, object payload = null, bool canNavigateBack = false)
        {
            SendSwitchContentMessage(messenger, typeof(T), payload, canNavigateBack);
        }

        public static void SendSwitchContentMessage(this IMessenger messenger, Type type, object payload = null, bool canNavigateBack = false)
        {
            // A type that is not an IViewModel throws before anything is sent; a null type fails
            // here with a NullReferenceException.
            if (!type.IsAssignableTo(typeof(IViewModel)))
            {
                throw new InvalidOperationException("Can only switch to viewmodels implementing IViewModel");
            }

            messenger.Send(new SwitchViewMessage(type, payload, canNavigateBack));
        }
    }
}
