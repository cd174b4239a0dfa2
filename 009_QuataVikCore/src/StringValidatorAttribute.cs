/*
 * Attaches string validation settings to a property, once and not inherited; by default Length is
 * 0, the value is not required and TrimMode is All.
 */
using System;

[AttributeUsage(AttributeTargets.Property, AllowMultiple=false, Inherited=false)]
public class StringValidatorAttribute : Attribute
{
  public int Length { get; set; }

  public bool IsRequired { get; set; }

  public TrimMode TrimMode { get; set; }

  public StringValidatorAttribute(int Length = 0, bool IsRequired = false, TrimMode TrimMode = global::TrimMode.All)
  {
    this.Length = Length;
    this.IsRequired = IsRequired;
    this.TrimMode = TrimMode;
  }
}
