/*
 * Two metadata attributes: ResourceNameAttribute tags a field with a resource name, and
 * DataProviderSupportAttribute tags a class with a value-member length and a caption resource
 * name. Each is read-only after construction and allowed once per target, without inheritance.
 */
using System;

[AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
public class ResourceNameAttribute : Attribute
{
    private string mResourceName;

    public string ResourceName { get { return mResourceName; } }

    public ResourceNameAttribute(string caption)
    {
        this.mResourceName = caption;
    }
}

[AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
public class DataProviderSupportAttribute : Attribute
{
    private short mValueMemberLength;
    private string mCaptionResource;

    public short ValueMemberLength { get { return mValueMemberLength; } }

    public string CaptionResource { get { return mCaptionResource; } }

    public DataProviderSupportAttribute(short length, string caption)
    {
        this.mValueMemberLength = length;
        this.mCaptionResource = caption;
    }
}
