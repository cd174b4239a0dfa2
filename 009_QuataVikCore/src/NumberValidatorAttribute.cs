/*
 * Attaches numeric validation settings to a property, once and not inherited. Unless the optional
 * constructor arguments say otherwise, Length is 15, Precision 2, the value is not required and
 * negatives are not allowed.
 */
using System;

[AttributeUsage(AttributeTargets.Property, Inherited=false, AllowMultiple=false)]
public class NumberValidatorAttribute : Attribute
{
  public short Length { get; set; }

  public short Precision { get; set; }

  public bool IsRequired { get; set; }

  public bool AllowNegative { get; set; }

  public NumberValidatorAttribute(short length = 15, short precision = 2, bool isRequired = false, bool allowNegative = false)
  {
    this.Length = length;
    this.Precision = precision;
    this.IsRequired = isRequired;
    this.AllowNegative = allowNegative;
  }
}
