/*
 * Declares the shared vocabulary of the core library. This includes enums that number states,
 * operations and display options, and interfaces that extension handlers, data providers, report
 * handlers and validators implement. It also holds delegates for callbacks and events, and the
 * token constants of a script parser. Nothing here runs on its own: the types only fix contracts
 * and numeric codes. Many enums give explicit values, but those without them are numbered from
 * zero in declaration order, so inserting or reordering members shifts every later number.
 */
using System;
using System.ServiceModel;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Data.Common;
using System.Reflection;
using System.IO;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using Independentsoft.Office;
using Microsoft.Practices.EnterpriseLibrary.Logging;

namespace QuataVik.Core
{
    /// <summary>
    /// Values follow declaration order from zero, so Add is 0 and MakeLeaf is 5.
    /// </summary>
    public enum TreeNodeChange
    {
        Add,
        Delete,
        Close,
        Open,
        MakeParent,
        MakeLeaf
    }

    /// <summary>
    /// DICTIONARYTS row ids of the caches kept here. The applications number their own caches
    /// 1-15 and 101-112, so these must stay clear of those.
    /// </summary>
    public enum QUATAVIKDictionaryType : short
    {
        /// <summary>
        /// The explicit numbers are the ids themselves, so renaming a member is harmless but
        /// changing a number changes which row is meant.
        /// </summary>
        adtCurr = 2,
        acdtargeted = 7,
        adtTemplate = 16,
        adtUserReport = 17,
        adtUserAccess = 18
    }

    public interface IDynamicValue
    {
        Object GetDynamicValue(string name);
    }

    public interface IMatchedUpdateKey
    {
        bool Matched(Object key);
    }

    /// <summary>
    /// Parameters are read and written by name through the indexer and described by ParametersInfo.
    /// Execute's callback defaults to null, so callers may omit it.
    /// </summary>
    public interface IDataProvider
    {
        Type RowType { get; }
        DataColumnsCollection Columns { get; }
        /// <summary>
        /// IndexerName publishes this indexer under the member name Parameter instead of the
        /// default Item, so languages without C# indexer syntax reach it as a property of that
        /// name.
        /// </summary>
        [IndexerName("Parameter")]
        Object this[string name] { get; set; }
        List<ExtendableRow> Execute(RowProcessedCallback callback = null);
        MetaData.ExtendableRowSchema Schema { get; }
        Dictionary<string, PropertyInfo> ParametersInfo { get; }
    }

    public interface IDocumentExtentionHandler
    {
        void SetDoc(PersistableObject doc);
        void SetBOS(BusinessObjectsServerBase bos);
        object InnerHandler { get; }
        void MakePrintSubstitutions(DocumentPrintWrapper pw);
        void Validate(StoreRequest sr);
        void Store(StoreRequest sr);
        void Delete();
    }

    public interface IDataProviderExtentionHandler
    {
        void SetRow(ExtendableRow row);
        void SetBOS(BusinessObjectsServerBase bos);
        void SetParameters(Dictionary<string, object> Parameters);
        void BeforeLoad(bool UpdateRows);
        bool OnEachRow();
        List<QuataVik.Core.AsFormatting> ConditionalFormatting();
        object InnerHandler { get; }
        string Caption();
        string CaptionToolTip();
    }

    public interface IDataViewSettingsHandler
    {
        void SetBOS(QuataVik.Core.BusinessObjectsServerBase bos);

        bool DefaultViewEnabled();
        bool IsViewEnabled(string name);
    }

    public enum DataViewTypes : byte
    {
        None,
        TableView,
        TreeView,
        CardView
    }

    /// <summary>
    /// No values are given, so members run from SeedSystem as 0 to ZigzagShop as 9.
    /// </summary>
    public enum SystemTypes : short
    {
        SeedSystem,
        Accountant,
        BookKeeper,
        Trade,
        HRMS,
        MarketPlace,
        SalesManagement,
        InternetTradeAdmin,
        ETL,
        ZigzagShop
    }

    /// <summary>
    /// Numbering starts at 1, so the default value 0 of this enum matches no named localization.
    /// </summary>
    public enum Localizations : short
    {
        Armenia = 1,
        Georgia = 2
    }

    /// <summary>
    /// The first five values equal those of MetaData.ColumnType, so a cast between the two keeps
    /// String through Boolean. ButtonToolTip (5) and Unknown (6) have no counterpart there.
    /// </summary>
    public enum DataColumnType
    {
        String = 0,
        Date = 1,
        Decimal = 2,
        Integer = 3,
        Boolean = 4,
        ButtonToolTip = 5,
        Unknown = 6,
    }

    public enum StoreMode
    {
        None,
        TimeStamp,
        All,
        WithRegenerateSystemEntriesOrDeleteEntries,
        ReProcessingDoc,
        WithoutValidation
    }

    /// <summary>
    /// Each member is one bit, so values combine. For example, File | Doc is 1 + 4 = 5, and All is
    /// 1 | 2 | 4 = 7; a test such as (x &amp; AttachType.Link) != 0 checks one kind within a
    /// combination.
    /// </summary>
    [Flags]
    public enum AttachType : byte
    {
        None = 0,
        File = 1 << 0,
        Link = 1 << 1,
        Doc = 1 << 2,
        All = File | Link | Doc
    }

    /// <summary>
    /// None is 1 and the rest follow as 2, 3 and 4, so the default value 0 is not a named mode.
    /// </summary>
    public enum LockReplacmentMode
    {
        None = 1,
        ReadUnCommitted,
        ReadCommitted,
        RepeatableRead
    }

    /// <summary>
    /// Codes are explicit bytes from 1 to 15, so adding an operation needs a new number rather than
    /// a position.
    /// </summary>
    public enum DocumentLogOp : byte
    {
        Created = 1,
        Edited = 2,
        ExportedToBank = 3,
        Imported = 4,
        Converted = 5,
        MadeDraft = 6,
        Processed = 7,
        EntriesDeleted = 8,
        SystemEntriesGenerated = 9,
        EditedOnlyCodeOfDirectories = 10,
        OrderNumberChanged = 11,
        VersionUpgraded = 12,
        ExportedToXML = 13,
        DateChanged = 14,
        Deleted = 15,
    }

    /// <summary>
    /// Members shared with DocumentLogOp keep the same numbers there (Created 1, Edited 2, Imported
    /// 4, Converted 5, EditedOnlyCodeOfDirectories 10, VersionUpgraded 12). GroupEdited takes 16,
    /// above the highest document code, 15.
    /// </summary>
    public enum DirectoriesLogOp : byte
    {
        Created = 1,
        Edited = 2,
        Imported = 4,
        Converted = 5,
        EditedOnlyCodeOfDirectories = 10,
        VersionUpgraded = 12,
        GroupEdited = 16
    }

    public interface IB2BClientFactory
    {
        QuataVik.b2b.b2bClient CreateB2BClient();
        QuataVik.b2b.V2.B2BClient CreateB2BV2Client();

        Cloud.Client.CloudClient CreateCloudClient();
    }

    public delegate void ButtonClickFunction();

    public delegate void RowProcessedCallback(RowProcessedCallbackArgs args);
    #region Events
    public delegate void ShowMessageEventHandler(object sender, ShowMessageEventArgs e);
    #endregion

    public enum PredefinedFormatNames
    {
        LightRedFillWithDarkRedText,
        YellowFillWithDarkYellowText,
        GreenFillWithDarkGreenText,
        LightRedFill,
        LightGreenFill,
        RedText,
        GreenText,
        BoldText,
        ItalicText,
        StrikethroughText,
        Custom
    }

    public enum AsFontStyle
    {
        Normal = 0,
        Italic = 1
    }

    public enum AsIconSetNames
    {
        Arrows3ColoredIconSet,
        Arrows3GrayIconSet,
        Triangles3IconSet,
        Arrows4GrayIconSet,
        Arrows4ColoredIconSet,
        Arrows5GrayIconSet,
        Arrows5ColoredIconSet,
        TrafficLights3UnrimmedIconSet,
        TrafficLights3RimmedIconSet,
        Signs3IconSet,
        TrafficLights4IconSet,
        RedToBlackIconSet,
        Symbols3CircledIconSet,
        Symbols3UncircledIconSet,
        Flags3IconSet,
        Stars3IconSet,
        Ratings4IconSet,
        Quarters5IconSet,
        Ratings5IconSet,
        Boxes5IconSet,
        PositiveNegativeArrowsColoredIconSet,
        PositiveNegativeArrowsGrayIconSet,
        PositiveNegativeTrianglesIconSet
    }

    public enum AsPredefinedDataBarFormatNames
    {
        BlueGradientDataBar,
        GreenGradientDataBar,
        RedGradientDataBar,
        OrangeGradientDataBar,
        LightBlueGradientDataBar,
        PurpleGradientDataBar,
        BlueSolidDataBar,
        GreenSolidDataBar,
        RedSolidDataBar,
        OrangeSolidDataBar,
        LightBlueSolidDataBar,
        PurpleSolidDataBar
    }

    public enum AsTopBottomRule
    {
        TopPercent,
        TopItems,
        BottomPercent,
        BottomItems,
        AboveAverage,
        BelowAverage,
        Unique,
        Duplicate
    }

    public delegate void MessageListenerEventEventHandler(string msg, string tag);

    public delegate void ExceptionListenerEventEventHandler(Exception ex, string tag);
}

public interface IUserReportHandler
{
    void SetBOS(QuataVik.Core.BusinessObjectsServerBase bos);
    void OnApplyDataProviderParameters();
    void SetDataItems(Dictionary<string, object> dis);
    void SetDataProvider(QuataVik.Core.IDataProvider idp);
    bool GroupMode { get; set; }
    QuataVik.Core.IDataProviderExtentionHandler DataProviderHandler { get; }
    object InnerHandler { get; }
    List<QuataVik.Core.AsFormatting> ConditionalFormatting();
    List<QuataVik.Core.ExtendableRow> EditRows(List<QuataVik.Core.ExtendableRow> Rows, QuataVik.Core.MetaData.ExtendableRowSchema scm);
    List<QuataVik.Core.ExtendableRow> EditGroupRows(List<QuataVik.Core.ExtendableRow> GroupRows, QuataVik.Core.MetaData.ExtendableRowSchema scm);
    string Caption();
    string CaptionToolTip();
}

namespace QuataVik.Core.BackupRestore
{
    public enum RequestModes
    {
        ExportToDropBox,
        ImportFromDropBox
    }

    public enum ProgressStep
    {
        PrepareFileForUpload,
        UploadToDropBox,
        DownloadFromDropBox,
        ImportBackupFile,
        CreateBackup,
        ZIPBackupFile,
        CopyToLocalFile
    }
}

namespace QuataVik.Core.Exchange
{
    public enum ImportMode
    {
        PreserveState,
        MakeDraft,
        MakeRegistered,
    }
}

namespace QuataVik.Core.MetaData
{
    public interface IValidate
    {
        /// <summary>
        /// The result comes back as the bool, and the text through message. Because message is an
        /// out parameter, every implementation must assign it before returning, even when the value
        /// is valid.
        /// </summary>
        bool Validate(Object Value, DataItem di, out string message);
    }

    public enum ViewColumnAction
    {
        Add,
        Remove,
        Modify
    }

    /// <summary>
    /// Regular is pinned to 1, so the later members are XML 2, Calculated 3, Aggregate 4 and
    /// Reference 5.
    /// </summary>
    public enum ColumnSourceType : short
    {
        Regular = 1,
        XML,
        Calculated,
        Aggregate,
        Reference
    }

    public enum UserReportShowMode
    {
        Folder,
        Excel
    }

    public enum UserRepExcelShowMode
    {
        CreateNew,
        FillFile,
        CopyFile,
        FillTemplate
    }

    public enum ViewLoadIndication
    {
        /// <summary>
        /// Members run from None as 0 to Default as 3, in the order written.
        /// </summary>
        None, Allways, LoadOnly, Default
    }

    public enum ColumnType
    {
        String = 0,
        Date = 1,
        Decimal = 2,
        Integer = 3,
        Boolean = 4,
    }

    public enum HorizontalAlignment : short
    {
        Left,
        Right,
        Center,
        Stretch
    }

    public enum AggregateFunctionType
    {
        Count, Sum, Min, Max, Avg, GroupBy
    }

    public enum AWPCommandType
    {
        SystemCall,
        UserReport,
        Tree
    }
}

/// <summary>
/// All is 3, numerically Left | Right (1 | 2) even without the Flags attribute. A bitwise test such
/// as (mode &amp; TrimMode.Left) != 0 therefore holds for both Left and All.
/// </summary>
public enum TrimMode : short
{
    None = 0,
    Left = 1,
    Right = 2,
    All = 3
}

namespace AsScriptParser
{
    /// <summary>
    /// Tokens of the script grammar as one-character or keyword strings.
    /// </summary>
    public static class modCommon
    {
        public const string sScript = "SCRIPT";
        public const string sComment = "COMMENT";
        public const string sSimple = "=";
        public const string sLBrace = "{";
        public const string sRBrace = "}";
        public const string sSemicol = ";";
        public const string sConcat = "+";
        public const string sQuote = "\"";
        public const string sComChar = "'";
        /// <summary>
        /// The concatenation yields the six characters {, space, }, +, = and ;, so a space also
        /// counts as a delimiter. sQuote and sComChar are not among them.
        /// </summary>
        public const string sDelims = sLBrace + " " + sRBrace + sConcat + sSimple + sSemicol;

        /// <summary>
        /// sMacDef and sMacComm reuse the characters of sSimple and sComChar, so the character
        /// alone does not tell a macro token from an ordinary one.
        /// </summary>
        public const string sMacSharp = "#";
        public const string sMacDef = "=";
        public const string sMacComm = "'";
        /// <summary>
        /// sErrDivider and sErrComma are separators within error text.
        /// </summary>
        public const string sErrDivider = "|";
        public const string sErrComma = ",";
    }
}
