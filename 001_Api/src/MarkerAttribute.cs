/*
 * Declares an empty attribute that can be applied once to a class, enum, method or field.
 */
using System;

[AttributeUsage(AttributeTargets.Class | AttributeTargets.Enum | AttributeTargets.Method | AttributeTargets.Field, Inherited = true, AllowMultiple = false)]
internal sealed class MarkerAttribute : Attribute
{
}
