/*
 * Describes conditional formatting rules as settable objects. A condition format, a top/bottom
 * rule format, a data-bar format and an icon-set format derive from AsFormatting and share its
 * IsFixed flag. UserDefinedFormat holds explicit colour, font and icon settings, and the condition
 * and top/bottom formats can carry one. Format, rule, icon-set and font-style names are stored as
 * strings and turned into enum values only when asked, through the Inner... methods, which fall
 * back to a default when the string is null or empty.
 */
using System;
using System.Data.SqlClient;

namespace QuataVik.Core
{
    public abstract class AsFormatting
    {
        public bool IsFixed { get; set; }

    }

    public class AsCondititionFormat : AsFormatting
    {
        public string Expression { get; set; }
        public string FieldName { get; set; }
        public bool ApplyToRow { get; set; }
        public UserDefinedFormat CustomFormat { get; set; }
        public string FormatName { get; set; }
        /// <summary>
        /// Parses FormatName by exact, case-sensitive enum member name. A null or empty name yields
        /// Custom, and a name that matches no member makes Enum.Parse throw ArgumentException. The
        /// constructor never sets FormatName, so a new instance returns Custom.
        /// </summary>
        public PredefinedFormatNames InnerFormatName()
        {
            if (FormatName != null && FormatName != "")
                return (PredefinedFormatNames)Enum.Parse(typeof(PredefinedFormatNames), FormatName);
            else
                return PredefinedFormatNames.Custom;
        }

        /// <summary>
        /// CustomFormat starts null, so code reading it has to allow for there being no user
        /// format.
        /// </summary>
        public AsCondititionFormat()
        {
            Expression = "";
            FieldName = "";
            ApplyToRow = false;
            CustomFormat = null;
        }
    }

    public class AsTopBottomRuleFormat : AsFormatting
    {
        public string FieldName { get; set; }
        public string FormatName { get; set; }
        public string Expression { get; set; }
        public UserDefinedFormat CustomFormat { get; set; }
        public string TopBottomRule { get; set; }
        public int CountOrPercent { get; set; }

        public PredefinedFormatNames InnerFormatName()
        {
            if (FormatName != null && FormatName != "")
                return (PredefinedFormatNames)Enum.Parse(typeof(PredefinedFormatNames), FormatName);
            else
                return PredefinedFormatNames.Custom;
        }

        /// <summary>
        /// Follows the same parsing pattern as InnerFormatName. The constructor's default string
        /// "TopItems" and the empty-string fallback both give AsTopBottomRule.TopItems.
        /// </summary>
        public AsTopBottomRule InnerTopBottomRule()
        {
            if (TopBottomRule != null && TopBottomRule != "")
                return (AsTopBottomRule)Enum.Parse(typeof(AsTopBottomRule), TopBottomRule);
            else
                return AsTopBottomRule.TopItems;
        }

        public AsTopBottomRuleFormat()
        {
            FieldName = "";
            TopBottomRule = "TopItems";
            CountOrPercent = 10;
            Expression = "";
        }
    }

    public class AsDataBarFormat : AsFormatting
    {
        public string FieldName { get; set; }
        /// <summary>
        /// A public field rather than a property, unlike the other settings here.
        /// </summary>
        public string DataBarFormatName = "";
        public string Expression { get; set; }
        public string SelectiveExpression { get; set; }

        /// <summary>
        /// An empty or null name gives LightBlueGradientDataBar. A freshly constructed instance
        /// holds "BlueGradientDataBar" and parses to that member instead, so only clearing the
        /// field reaches the fallback.
        /// </summary>
        public AsPredefinedDataBarFormatNames InnerFormatName()
        {
            if (DataBarFormatName != null && DataBarFormatName != "")
                return (AsPredefinedDataBarFormatNames)Enum.Parse(typeof(AsPredefinedDataBarFormatNames), DataBarFormatName);
            else
                return AsPredefinedDataBarFormatNames.LightBlueGradientDataBar;
        }

        public AsDataBarFormat() : base()
        {
            FieldName = "";
            DataBarFormatName = "BlueGradientDataBar";
            Expression = "";
            SelectiveExpression = "";
        }
    }

    public class AsIconSetFormat : AsFormatting
    {
        public string FieldName { get; set; }
        public string IconSetName { get; set; }
        public string Expression { get; set; }
        public string SelectiveExpression { get; set; }

        /// <summary>
        /// Parses IconSetName the same way. A new instance already holds the default member name,
        /// so the fallback applies only after the name is set to null or empty.
        /// </summary>
        public AsIconSetNames InnerIconSetName()
        {
            if (IconSetName != null && IconSetName != "")
                return (AsIconSetNames)Enum.Parse(typeof(AsIconSetNames), IconSetName);
            else
                return AsIconSetNames.TrafficLights3UnrimmedIconSet;
        }

        public AsIconSetFormat() : base()
        {
            FieldName = "";
            IconSetName = "TrafficLights3UnrimmedIconSet";
            Expression = "";
            SelectiveExpression = "";
        }
    }

    public class UserDefinedFormat
    {
        public string BackgroundColor { get; set; }
        public string ForegroundColor { get; set; }
        public string FontFamily { get; set; }
        public double FontSize { get; set; }
        public string FontStyle { get; set; }
        public string IconName { get; set; }
        public string IconUri { get; set; }

        /// <summary>
        /// An empty FontStyle, which is the constructor default, yields AsFontStyle.Normal without
        /// calling Enum.Parse.
        /// </summary>
        public AsFontStyle InnerFontStyle()
        {
            if (FontStyle != null && FontStyle != "")
                return (AsFontStyle)Enum.Parse(typeof(AsFontStyle), FontStyle);
            else
                return AsFontStyle.Normal;
        }
        public bool FontIsBold { get; set; }
        /// <summary>
        /// Every string setting starts as an empty string rather than null, FontSize starts at -1
        /// and FontIsBold starts false.
        /// </summary>
        public UserDefinedFormat()
        {
            BackgroundColor = "";
            ForegroundColor = "";
            FontSize = -1;
            FontFamily = "";
            FontIsBold = false;
            FontStyle = "";
            IconName = "";
            IconUri = "";
        }
    }
}
