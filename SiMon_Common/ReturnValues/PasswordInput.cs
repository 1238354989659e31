/*
 * Immutable result pairing an entered password with whether to remember it, which defaults to
 * true.
 */
namespace SiMon_Common.ReturnValues {
    public class PasswordInput {
        public string Password { get; }

        public bool ShouldRemember { get; }

        public PasswordInput(string password, bool shouldRemember = true) {
            Password = password;
            ShouldRemember = shouldRemember;
        }
    }
}
