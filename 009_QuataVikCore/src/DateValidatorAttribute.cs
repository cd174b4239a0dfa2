/*
 * Marks a property, once and not inherited, with a date check whose AllowTime flag defaults to
 * false.
 */
using System;

[AttributeUsage(AttributeTargets.Property, Inherited=false, AllowMultiple=false)]
public class DateValidatorAttribute : Attribute
{
  public bool AllowTime { get; set; }

  public DateValidatorAttribute(bool allowTime = false)
  {
    this.AllowTime = allowTime;
  }
}
