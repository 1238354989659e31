/*
 * Declares a marker attribute, usable once per class and not inherited by subclasses.
 */
using System;

namespace OneOf
{
    [System.AttributeUsage(System.AttributeTargets.Class, Inherited = false, AllowMultiple = false)]
      sealed class GenerateOneOfAttribute : Attribute
    {
        public GenerateOneOfAttribute()
        {
        }
    }
}
