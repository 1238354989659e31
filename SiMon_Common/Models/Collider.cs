/*
 * Observable base whose subclasses supply read-only X/Y positions; Tag carries any attached
 * object.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace SiMon_Common.Models {
    public abstract class Collider : ObservableObject {
        public abstract double PositionX { get; }
        public abstract double PositionY { get; }
        public object? Tag { get; set; }
    }
}
