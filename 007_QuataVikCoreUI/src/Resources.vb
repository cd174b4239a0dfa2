Option Strict On
Option Explicit On

'''<summary>
'''  The localized strings of QuataVik.Core.UI (Resources.resx); XAML reads them with x:Static.
'''</summary>
Public Class Resources

    ''' <summary>
    ''' Holds the single ResourceManager that every property below reads through. It stays Nothing
    ''' until the ResourceManager property is first read, so no resource loading happens until a
    ''' caller or a XAML x:Static reference asks for a string. The Global. prefix on the type is
    ''' required. The class declares a String property named System, and inside the class an
    ''' unqualified System would bind to that property instead of the namespace.
    ''' </summary>
    Private Shared resourceMan As Global.System.Resources.ResourceManager

    ''' <summary>
    ''' This is the culture passed to every GetString call. It is Nothing until Culture is set, and
    ''' a Nothing culture makes the manager use the calling thread's CurrentUICulture at the moment
    ''' of each read. Because the field is Shared, once it is set it overrides that choice for every
    ''' property and for every thread at the same time.
    ''' </summary>
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    ''' <summary>
    ''' Builds the manager on the first read and returns the stored instance afterwards. All string
    ''' properties therefore share one manager and its per-culture cache of loaded resource sets.
    ''' The check and the assignment are not locked, so two threads reading at once can each build a
    ''' manager and one assignment replaces the other. Both were built from the same base name and
    ''' assembly, so either serves the same strings.
    ''' </summary>
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            ' ReferenceEquals compares the reference directly and calls no equality operator, so
            ' the only question asked is whether a manager has been stored yet.
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                ' The base name plus the assembly that defines this class decide where strings
                ' come from. Neutral strings are read from the embedded resource
                ' QuataVik.Core.UI.Resources.resources in this assembly. A culture such as fr-FR
                ' is looked for first in that culture's satellite assembly. If the resx moves or
                ' the root namespace changes, the embedded name no longer matches, and reads throw
                ' MissingManifestResourceException instead of returning Nothing.
                resourceMan = New Global.System.Resources.ResourceManager("QuataVik.Core.UI.Resources", GetType(Resources).Assembly)
            End If
            ' The same object goes to the first caller and to every later caller, so the manager's
            ' per-culture caching is shared by all properties.
            Return resourceMan
        End Get
    End Property

    ''' <summary>
    ''' Nothing is cached or reloaded when this changes, so the next property read simply uses the
    ''' new value. Strings already handed out keep their text. That includes values that XAML took
    ''' through x:Static when an element loaded, because x:Static reads the member once, at load.
    ''' Assigning Nothing makes reads follow the calling thread's CurrentUICulture again.
    ''' </summary>
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            ' Any value is accepted without a check. A culture that has no satellite resources
            ' does not fail here: each read falls back through its parent cultures to the neutral
            ' strings.
            resourceCulture = value
        End Set
    End Property

    ''' <summary>
    ''' Every property below has the same shape: a Shared read-only String whose getter passes its
    ''' own quoted key and resourceCulture to the shared manager. They must be Shared because
    ''' x:Static in XAML can only reach static members. Adding a string means adding a resx entry
    ''' and a property whose literal matches the entry name exactly.
    ''' </summary>
    Public Shared ReadOnly Property ASECRCheckNamesHeader() As String
        Get
            ' Worked example of the lookup: with Culture set to fr-FR, the manager searches for
            ' this key in the fr-FR resources, then in fr, then in the neutral resources in the
            ' main assembly, and returns the first match. A translation that covers only some keys
            ' therefore shows neutral text for the rest. If no level has the key, the property
            ' returns Nothing.
            Return ResourceManager.GetString("ASECRCheckNamesHeader", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ASerrWindow and ASECRCheckNamesHeader begin with the same letters in different case. The
    ''' default lookup is case-sensitive, so each literal must match its resx entry character for
    ''' character.
    ''' </summary>
    Public Shared ReadOnly Property ASerrWindow() As String
        Get
            Return ResourceManager.GetString("ASerrWindow", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' AWPDefinitions, ConfAWPDel and SystemAWPDefDeleteNotAllowed share a prefix but are three
    ''' independent entries. Editing one entry's text or name does not affect the other two.
    ''' </summary>
    Public Shared ReadOnly Property AWPDefinitions() As String
        Get
            Return ResourceManager.GetString("AWPDefinitions", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The properties are in ordinal order, where every uppercase letter sorts before any lowercase
    ''' one. That is why ActorInfoCombineInb2b, with a lowercase c in second place, follows
    ''' AWPDefinitions. The order only helps reading; lookup ignores it. The lowercase b2b here
    ''' differs from the B2B in ManageB2BProductsAndServices, and each literal must keep its own
    ''' casing.
    ''' </summary>
    Public Shared ReadOnly Property ActorInfoCombineInb2b() As String
        Get
            Return ResourceManager.GetString("ActorInfoCombineInb2b", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Add and NewAdd are separate keys, so translating one leaves the other at its own fallback
    ''' text.
    ''' </summary>
    Public Shared ReadOnly Property Add() As String
        Get
            Return ResourceManager.GetString("Add", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property All() As String
        Get
            Return ResourceManager.GetString("All", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ApproveDelete, AskContinue and Confirm are three separate entries with no shared text.
    ''' Changing the wording of one leaves the other two as they are.
    ''' </summary>
    Public Shared ReadOnly Property ApproveDelete() As String
        Get
            Return ResourceManager.GetString("ApproveDelete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AskContinue() As String
        Get
            Return ResourceManager.GetString("AskContinue", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property At() As String
        Get
            Return ResourceManager.GetString("At", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The attachment texts are spread across the sort order because their key prefixes differ:
    ''' AttachPdfFile, AttachedFiles, DeleteAttachmentFile, EditAttachmentFile, ExistAttachment,
    ''' NoAttachmentsFound and ViewAttachments. A search for one prefix finds only some of the
    ''' seven.
    ''' </summary>
    Public Shared ReadOnly Property AttachPdfFile() As String
        Get
            Return ResourceManager.GetString("AttachPdfFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property AttachedFiles() As String
        Get
            Return ResourceManager.GetString("AttachedFiles", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property BarCodes() As String
        Get
            Return ResourceManager.GetString("BarCodes", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' CPACodeShort sorts before CalculateReport because ordinal order puts uppercase P before
    ''' lowercase a. A new key is placed by the same rule if the ordering is to be kept.
    ''' </summary>
    Public Shared ReadOnly Property CPACodeShort() As String
        Get
            Return ResourceManager.GetString("CPACodeShort", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CalculateReport() As String
        Get
            Return ResourceManager.GetString("CalculateReport", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' CaptionLen and CodeLen return their stored text exactly as is. Any value a caller inserts
    ''' into that text is added by the caller, never by these getters.
    ''' </summary>
    Public Shared ReadOnly Property CaptionLen() As String
        Get
            Return ResourceManager.GetString("CaptionLen", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Category and Categories are separate keys, as are the other singular and plural pairs here:
    ''' Currency and Currencies, DocumentType and DocumentTypes, DocumentState and DocumentStates,
    ''' and PrintTemplate and PrintTemplates. Translating one member of a pair does not cover the
    ''' other.
    ''' </summary>
    Public Shared ReadOnly Property Categories() As String
        Get
            Return ResourceManager.GetString("Categories", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Category() As String
        Get
            Return ResourceManager.GetString("Category", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' CertificateError and SelectCertificate, further down, are independent entries. Neither one's
    ''' text is derived from the other's.
    ''' </summary>
    Public Shared ReadOnly Property CertificateError() As String
        Get
            Return ResourceManager.GetString("CertificateError", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Classifiers() As String
        Get
            Return ResourceManager.GetString("Classifiers", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Closed() As String
        Get
            Return ResourceManager.GetString("Closed", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Code, CodeLen and CPACodeShort are three distinct keys. The shorter name is not a fallback
    ''' for the longer ones, because the manager matches whole key names only.
    ''' </summary>
    Public Shared ReadOnly Property Code() As String
        Get
            Return ResourceManager.GetString("Code", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CodeLen() As String
        Get
            Return ResourceManager.GetString("CodeLen", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Color, like File, Directory, Image, DataView, Name and System below, shares its name with a
    ''' framework type or namespace. Inside this class the unqualified name binds to the String
    ''' property, so code added here must qualify such types with Global.
    ''' </summary>
    Public Shared ReadOnly Property Color() As String
        Get
            Return ResourceManager.GetString("Color", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Comment() As String
        Get
            Return ResourceManager.GetString("Comment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CompName() As String
        Get
            Return ResourceManager.GetString("CompName", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' CompareOpEmpty is read like every other key. An empty string stored in the resx is returned
    ''' as an empty String, while a key with no entry at all yields Nothing.
    ''' </summary>
    Public Shared ReadOnly Property CompareOpEmpty() As String
        Get
            Return ResourceManager.GetString("CompareOpEmpty", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The five Conf*Del keys (AWP, DataView, Record, UserReport, UserScript) are separate entries,
    ''' and each needs its own translation. They parallel, but do not share text with, the five
    ''' System*DeleteNotAllowed keys further down.
    ''' </summary>
    Public Shared ReadOnly Property ConfAWPDel() As String
        Get
            Return ResourceManager.GetString("ConfAWPDel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfDataViewDel() As String
        Get
            Return ResourceManager.GetString("ConfDataViewDel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfRecordDel() As String
        Get
            Return ResourceManager.GetString("ConfRecordDel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfUserReportDel() As String
        Get
            Return ResourceManager.GetString("ConfUserReportDel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConfUserScriptDel() As String
        Get
            Return ResourceManager.GetString("ConfUserScriptDel", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Confirm() As String
        Get
            Return ResourceManager.GetString("Confirm", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ConnWindow, ConnectionID and DatabaseConnections are unrelated lookups despite the shared
    ''' word. Each returns only its own entry.
    ''' </summary>
    Public Shared ReadOnly Property ConnWindow() As String
        Get
            Return ResourceManager.GetString("ConnWindow", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConnectionID() As String
        Get
            Return ResourceManager.GetString("ConnectionID", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ConvertToXML() As String
        Get
            Return ResourceManager.GetString("ConvertToXML", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Copy, CopyFilterText and CreateCopy are three keys. A culture that translates Copy does not
    ''' thereby translate the longer two.
    ''' </summary>
    Public Shared ReadOnly Property Copy() As String
        Get
            Return ResourceManager.GetString("Copy", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CopyFilterText() As String
        Get
            Return ResourceManager.GetString("CopyFilterText", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CreateCopy() As String
        Get
            Return ResourceManager.GetString("CreateCopy", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' CreationDate and ModifiedDate are stored separately, so a culture can translate one and fall
    ''' back to neutral text for the other.
    ''' </summary>
    Public Shared ReadOnly Property CreationDate() As String
        Get
            Return ResourceManager.GetString("CreationDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Currencies() As String
        Get
            Return ResourceManager.GetString("Currencies", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Currency() As String
        Get
            Return ResourceManager.GetString("Currency", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The Current period set has four periods (Month, Quarter, Week, Year), each in four forms:
    ''' bare, Begin, End and ToDate. That gives 4 × 4 = 16 accessors, from CurrentMonth through
    ''' CurrentYearToDate. The Previous set further down has no ToDate form.
    ''' </summary>
    Public Shared ReadOnly Property CurrentMonth() As String
        Get
            Return ResourceManager.GetString("CurrentMonth", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentMonthBegin() As String
        Get
            Return ResourceManager.GetString("CurrentMonthBegin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentMonthEnd() As String
        Get
            Return ResourceManager.GetString("CurrentMonthEnd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentMonthToDate() As String
        Get
            Return ResourceManager.GetString("CurrentMonthToDate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' CurrentQuarter sits between the month and week keys only because of alphabetical order. Its
    ''' four forms follow the same bare, Begin, End, ToDate pattern as the other periods.
    ''' </summary>
    Public Shared ReadOnly Property CurrentQuarter() As String
        Get
            Return ResourceManager.GetString("CurrentQuarter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentQuarterBegin() As String
        Get
            Return ResourceManager.GetString("CurrentQuarterBegin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentQuarterEnd() As String
        Get
            Return ResourceManager.GetString("CurrentQuarterEnd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentQuarterToDate() As String
        Get
            Return ResourceManager.GetString("CurrentQuarterToDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentWeek() As String
        Get
            Return ResourceManager.GetString("CurrentWeek", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentWeekBegin() As String
        Get
            Return ResourceManager.GetString("CurrentWeekBegin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentWeekEnd() As String
        Get
            Return ResourceManager.GetString("CurrentWeekEnd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentWeekToDate() As String
        Get
            Return ResourceManager.GetString("CurrentWeekToDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentYear() As String
        Get
            Return ResourceManager.GetString("CurrentYear", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentYearBegin() As String
        Get
            Return ResourceManager.GetString("CurrentYearBegin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentYearEnd() As String
        Get
            Return ResourceManager.GetString("CurrentYearEnd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentYearToDate() As String
        Get
            Return ResourceManager.GetString("CurrentYearToDate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Customer and CustomerName are separate entries. Callers that need both read two keys.
    ''' </summary>
    Public Shared ReadOnly Property Customer() As String
        Get
            Return ResourceManager.GetString("Customer", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property CustomerName() As String
        Get
            Return ResourceManager.GetString("CustomerName", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' DataSource and DataSourceName are independent. Neither getter composes its text from the
    ''' other.
    ''' </summary>
    Public Shared ReadOnly Property DataSource() As String
        Get
            Return ResourceManager.GetString("DataSource", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DataSourceName() As String
        Get
            Return ResourceManager.GetString("DataSourceName", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Inside this class DataView names this String property, not the System.Data type of the same
    ''' name. Any use of that type here needs the Global.System.Data qualification.
    ''' </summary>
    Public Shared ReadOnly Property DataView() As String
        Get
            Return ResourceManager.GetString("DataView", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' DataViewsExtensions, DocumentsExtensions and HasExtension are three distinct keys. The
    ''' shared word ties them together only in the name.
    ''' </summary>
    Public Shared ReadOnly Property DataViewsExtensions() As String
        Get
            Return ResourceManager.GetString("DataViewsExtensions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Database() As String
        Get
            Return ResourceManager.GetString("Database", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DatabaseConnections() As String
        Get
            Return ResourceManager.GetString("DatabaseConnections", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Database and DatabaseLog are separate entries, so a culture may translate one and fall back
    ''' to neutral text for the other.
    ''' </summary>
    Public Shared ReadOnly Property DatabaseLog() As String
        Get
            Return ResourceManager.GetString("DatabaseLog", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' DatePeriod, DatePeriodBegin and DatePeriodEnd follow the bare, Begin, End naming of the
    ''' Previous period keys, without a ToDate form.
    ''' </summary>
    Public Shared ReadOnly Property DatePeriod() As String
        Get
            Return ResourceManager.GetString("DatePeriod", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DatePeriodBegin() As String
        Get
            Return ResourceManager.GetString("DatePeriodBegin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DatePeriodEnd() As String
        Get
            Return ResourceManager.GetString("DatePeriodEnd", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The Word suffix in DateWord, TypeWord and UserNameWord keeps these keys distinct from Dates,
    ''' OpType and UserName. Both members of each pair exist as separate entries.
    ''' </summary>
    Public Shared ReadOnly Property DateWord() As String
        Get
            Return ResourceManager.GetString("DateWord", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Dates() As String
        Get
            Return ResourceManager.GetString("Dates", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' DefaultForBaseView, SetDefaultOff and SetDefaultOn are three separate lookups, and none is
    ''' derived from another.
    ''' </summary>
    Public Shared ReadOnly Property DefaultForBaseView() As String
        Get
            Return ResourceManager.GetString("DefaultForBaseView", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Delete() As String
        Get
            Return ResourceManager.GetString("Delete", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DeleteAttachmentFile() As String
        Get
            Return ResourceManager.GetString("DeleteAttachmentFile", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' DeleteSelected, EditSelected, PrintSelectedRows and StatusSelectedRows each have their own
    ''' entry. The shared Selected wording is not a common part the getters combine.
    ''' </summary>
    Public Shared ReadOnly Property DeleteSelected() As String
        Get
            Return ResourceManager.GetString("DeleteSelected", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DeliveryDate() As String
        Get
            Return ResourceManager.GetString("DeliveryDate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Description() As String
        Get
            Return ResourceManager.GetString("Description", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Details() As String
        Get
            Return ResourceManager.GetString("Details", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Within this class Directory and File name String properties, so System.IO types written here
    ''' need the Global.System.IO prefix.
    ''' </summary>
    Public Shared ReadOnly Property Directory() As String
        Get
            Return ResourceManager.GetString("Directory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DirectoryItemLogCaption() As String
        Get
            Return ResourceManager.GetString("DirectoryItemLogCaption", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Disable and Enable are two entries, and TemplateEnabled is a third. Nothing links their
    ''' texts.
    ''' </summary>
    Public Shared ReadOnly Property Disable() As String
        Get
            Return ResourceManager.GetString("Disable", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The Document keys run from Document through DocumentsExtensions in one block because they
    ''' share a prefix. DocumentBased and PrefixBased, further down, are a separate pair of entries.
    ''' </summary>
    Public Shared ReadOnly Property Document() As String
        Get
            Return ResourceManager.GetString("Document", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DocumentBased() As String
        Get
            Return ResourceManager.GetString("DocumentBased", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DocumentHistory() As String
        Get
            Return ResourceManager.GetString("DocumentHistory", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DocumentState() As String
        Get
            Return ResourceManager.GetString("DocumentState", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DocumentStates() As String
        Get
            Return ResourceManager.GetString("DocumentStates", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DocumentType() As String
        Get
            Return ResourceManager.GetString("DocumentType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DocumentTypes() As String
        Get
            Return ResourceManager.GetString("DocumentTypes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Documents() As String
        Get
            Return ResourceManager.GetString("Documents", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DocumentsExtensions() As String
        Get
            Return ResourceManager.GetString("DocumentsExtensions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property DropDown() As String
        Get
            Return ResourceManager.GetString("DropDown", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property EasyPay() As String
        Get
            Return ResourceManager.GetString("EasyPay", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Edit, EditAttachmentFile, EditPrintTemplate and EditSelected are four independent keys with
    ''' a common prefix.
    ''' </summary>
    Public Shared ReadOnly Property Edit() As String
        Get
            Return ResourceManager.GetString("Edit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property EditAttachmentFile() As String
        Get
            Return ResourceManager.GetString("EditAttachmentFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property EditPrintTemplate() As String
        Get
            Return ResourceManager.GetString("EditPrintTemplate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property EditSelected() As String
        Get
            Return ResourceManager.GetString("EditSelected", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Email, Phone and WebSite are looked up one by one. Whatever text each entry holds is
    ''' returned as is.
    ''' </summary>
    Public Shared ReadOnly Property Email() As String
        Get
            Return ResourceManager.GetString("Email", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Enable() As String
        Get
            Return ResourceManager.GetString("Enable", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ExchangeRate, ExchangeRateShort and ExchangeRates are three entries. The Short form is its
    ''' own key, not a shortening the getter performs.
    ''' </summary>
    Public Shared ReadOnly Property ExchangeRate() As String
        Get
            Return ResourceManager.GetString("ExchangeRate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExchangeRateShort() As String
        Get
            Return ResourceManager.GetString("ExchangeRateShort", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExchangeRates() As String
        Get
            Return ResourceManager.GetString("ExchangeRates", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExistAttachment() As String
        Get
            Return ResourceManager.GetString("ExistAttachment", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExploreFileFolder() As String
        Get
            Return ResourceManager.GetString("ExploreFileFolder", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ExportFile and FileExport differ only in word order but are distinct keys. Mixing them up
    ''' returns the other entry's text, or Nothing if that entry is absent.
    ''' </summary>
    Public Shared ReadOnly Property ExportFile() As String
        Get
            Return ResourceManager.GetString("ExportFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExportFileSelection() As String
        Get
            Return ResourceManager.GetString("ExportFileSelection", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExportOk() As String
        Get
            Return ResourceManager.GetString("ExportOk", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ExportToExcel() As String
        Get
            Return ResourceManager.GetString("ExportToExcel", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' FieldIsEmptyWithoutName, FieldIsReadOnly and NoFieldEditDemand are three unrelated entries.
    ''' Each returns only its stored text.
    ''' </summary>
    Public Shared ReadOnly Property FieldIsEmptyWithoutName() As String
        Get
            Return ResourceManager.GetString("FieldIsEmptyWithoutName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FieldIsReadOnly() As String
        Get
            Return ResourceManager.GetString("FieldIsReadOnly", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' File, like Directory, hides System.IO.File within this class's scope. That is one more
    ''' reason every framework type in this file is written with Global.
    ''' </summary>
    Public Shared ReadOnly Property File() As String
        Get
            Return ResourceManager.GetString("File", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FileDoesNotExist() As String
        Get
            Return ResourceManager.GetString("FileDoesNotExist", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FileExport() As String
        Get
            Return ResourceManager.GetString("FileExport", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FilesFromDropBox() As String
        Get
            Return ResourceManager.GetString("FilesFromDropBox", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FilterCondition() As String
        Get
            Return ResourceManager.GetString("FilterCondition", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Fraction() As String
        Get
            Return ResourceManager.GetString("Fraction", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property FullName() As String
        Get
            Return ResourceManager.GetString("FullName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property General() As String
        Get
            Return ResourceManager.GetString("General", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' GridSummaryAvg, Count, Max and Min form a set of four. SummaryAvg, Max and Min further down
    ''' form a separate set of three with no Count. RepAvg and RepCount are a third pair. None of
    ''' the sets shares entries with another.
    ''' </summary>
    Public Shared ReadOnly Property GridSummaryAvg() As String
        Get
            Return ResourceManager.GetString("GridSummaryAvg", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GridSummaryCount() As String
        Get
            Return ResourceManager.GetString("GridSummaryCount", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GridSummaryMax() As String
        Get
            Return ResourceManager.GetString("GridSummaryMax", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GridSummaryMin() As String
        Get
            Return ResourceManager.GetString("GridSummaryMin", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Group and GroupName are separate keys, read independently.
    ''' </summary>
    Public Shared ReadOnly Property Group() As String
        Get
            Return ResourceManager.GetString("Group", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property GroupName() As String
        Get
            Return ResourceManager.GetString("GroupName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property HasExtension() As String
        Get
            Return ResourceManager.GetString("HasExtension", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Home() As String
        Get
            Return ResourceManager.GetString("Home", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Idram() As String
        Get
            Return ResourceManager.GetString("Idram", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Image() As String
        Get
            Return ResourceManager.GetString("Image", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ImportFile and ImportFileSelection mirror ExportFile and ExportFileSelection in name only.
    ''' The four are independent entries.
    ''' </summary>
    Public Shared ReadOnly Property ImportFile() As String
        Get
            Return ResourceManager.GetString("ImportFile", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ImportFileSelection() As String
        Get
            Return ResourceManager.GetString("ImportFileSelection", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InecoPay() As String
        Get
            Return ResourceManager.GetString("InecoPay", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' InvalidColumnName and InvalidFileFormat are independent. A key with no entry returns Nothing
    ''' rather than an error.
    ''' </summary>
    Public Shared ReadOnly Property InvalidColumnName() As String
        Get
            Return ResourceManager.GetString("InvalidColumnName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property InvalidFileFormat() As String
        Get
            Return ResourceManager.GetString("InvalidFileFormat", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' IsAvailableOnPatverSite is used exactly as spelled. The resx entry must carry the same name
    ''' and casing.
    ''' </summary>
    Public Shared ReadOnly Property IsAvailableOnPatverSite() As String
        Get
            Return ResourceManager.GetString("IsAvailableOnPatverSite", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' IsService and Product are separate entries with no shared text.
    ''' </summary>
    Public Shared ReadOnly Property IsService() As String
        Get
            Return ResourceManager.GetString("IsService", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ItemList() As String
        Get
            Return ResourceManager.GetString("ItemList", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property KeyNumber() As String
        Get
            Return ResourceManager.GetString("KeyNumber", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property LastCommand() As String
        Get
            Return ResourceManager.GetString("LastCommand", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' LastXDays returns its stored text unchanged. Any number shown with it comes from the caller.
    ''' </summary>
    Public Shared ReadOnly Property LastXDays() As String
        Get
            Return ResourceManager.GetString("LastXDays", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Login() As String
        Get
            Return ResourceManager.GetString("Login", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' MakeNotProcessed is looked up by its full name, and no shorter key stands in for it.
    ''' </summary>
    Public Shared ReadOnly Property MakeNotProcessed() As String
        Get
            Return ResourceManager.GetString("MakeNotProcessed", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ManageB2BProductsAndServices and OrganizationDataOnB2BNotExist use uppercase B2B, while
    ''' SendDataTob2b and b2bPurchaseOrders use lowercase. Each literal must match its own entry's
    ''' casing.
    ''' </summary>
    Public Shared ReadOnly Property ManageB2BProductsAndServices() As String
        Get
            Return ResourceManager.GetString("ManageB2BProductsAndServices", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MeasureUnit() As String
        Get
            Return ResourceManager.GetString("MeasureUnit", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ModifiedDate() As String
        Get
            Return ResourceManager.GetString("ModifiedDate", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' MoveDown and MoveUp are two separate keys, and neither text is derived from the other.
    ''' </summary>
    Public Shared ReadOnly Property MoveDown() As String
        Get
            Return ResourceManager.GetString("MoveDown", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property MoveUp() As String
        Get
            Return ResourceManager.GetString("MoveUp", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Multilevel() As String
        Get
            Return ResourceManager.GetString("Multilevel", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The Shared property Name is a String here. Within this class an unqualified Name refers to
    ''' it.
    ''' </summary>
    Public Shared ReadOnly Property Name() As String
        Get
            Return ResourceManager.GetString("Name", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NameOfDirectories() As String
        Get
            Return ResourceManager.GetString("NameOfDirectories", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NewAdd() As String
        Get
            Return ResourceManager.GetString("NewAdd", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' No and Yes are separate entries that sit far apart only because of alphabetical order.
    ''' </summary>
    Public Shared ReadOnly Property No() As String
        Get
            Return ResourceManager.GetString("No", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoAttachmentsFound() As String
        Get
            Return ResourceManager.GetString("NoAttachmentsFound", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NoFieldEditDemand() As String
        Get
            Return ResourceManager.GetString("NoFieldEditDemand", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property NodeName() As String
        Get
            Return ResourceManager.GetString("NodeName", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' NumOfOperations, OpType and Operation are three independent keys.
    ''' </summary>
    Public Shared ReadOnly Property NumOfOperations() As String
        Get
            Return ResourceManager.GetString("NumOfOperations", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OpType() As String
        Get
            Return ResourceManager.GetString("OpType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Open() As String
        Get
            Return ResourceManager.GetString("Open", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Operation() As String
        Get
            Return ResourceManager.GetString("Operation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OptionsTaxCode() As String
        Get
            Return ResourceManager.GetString("OptionsTaxCode", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property OrganizationDataOnB2BNotExist() As String
        Get
            Return ResourceManager.GetString("OrganizationDataOnB2BNotExist", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Parent, like every key here, is matched as a whole name. Parent is not treated as a prefix
    ''' of any other entry.
    ''' </summary>
    Public Shared ReadOnly Property Parent() As String
        Get
            Return ResourceManager.GetString("Parent", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PayX() As String
        Get
            Return ResourceManager.GetString("PayX", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Pending() As String
        Get
            Return ResourceManager.GetString("Pending", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Period is a distinct entry from DatePeriod, and neither lookup falls back to the other.
    ''' </summary>
    Public Shared ReadOnly Property Period() As String
        Get
            Return ResourceManager.GetString("Period", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Phone() As String
        Get
            Return ResourceManager.GetString("Phone", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrefixBased() As String
        Get
            Return ResourceManager.GetString("PrefixBased", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The Previous period set has four periods, each with bare, Begin and End forms only: 4 × 3 =
    ''' 12 accessors, from PreviousMonth through PreviousYearEnd. The Current set above has the
    ''' extra ToDate form.
    ''' </summary>
    Public Shared ReadOnly Property PreviousMonth() As String
        Get
            Return ResourceManager.GetString("PreviousMonth", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousMonthBegin() As String
        Get
            Return ResourceManager.GetString("PreviousMonthBegin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousMonthEnd() As String
        Get
            Return ResourceManager.GetString("PreviousMonthEnd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousQuarter() As String
        Get
            Return ResourceManager.GetString("PreviousQuarter", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousQuarterBegin() As String
        Get
            Return ResourceManager.GetString("PreviousQuarterBegin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousQuarterEnd() As String
        Get
            Return ResourceManager.GetString("PreviousQuarterEnd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousWeek() As String
        Get
            Return ResourceManager.GetString("PreviousWeek", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousWeekBegin() As String
        Get
            Return ResourceManager.GetString("PreviousWeekBegin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousWeekEnd() As String
        Get
            Return ResourceManager.GetString("PreviousWeekEnd", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousYear() As String
        Get
            Return ResourceManager.GetString("PreviousYear", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousYearBegin() As String
        Get
            Return ResourceManager.GetString("PreviousYearBegin", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PreviousYearEnd() As String
        Get
            Return ResourceManager.GetString("PreviousYearEnd", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Print, PrintSelectedRows, PrintTemplate, PrintTemplateType, PrintTemplates,
    ''' PrintedByAsSystem and PrintedByAsSystemWebPage are seven separate entries.
    ''' </summary>
    Public Shared ReadOnly Property Print() As String
        Get
            Return ResourceManager.GetString("Print", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrintSelectedRows() As String
        Get
            Return ResourceManager.GetString("PrintSelectedRows", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrintTemplate() As String
        Get
            Return ResourceManager.GetString("PrintTemplate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrintTemplateType() As String
        Get
            Return ResourceManager.GetString("PrintTemplateType", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrintTemplates() As String
        Get
            Return ResourceManager.GetString("PrintTemplates", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrintedByAsSystem() As String
        Get
            Return ResourceManager.GetString("PrintedByAsSystem", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property PrintedByAsSystemWebPage() As String
        Get
            Return ResourceManager.GetString("PrintedByAsSystemWebPage", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Product() As String
        Get
            Return ResourceManager.GetString("Product", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Quantity() As String
        Get
            Return ResourceManager.GetString("Quantity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Received() As String
        Get
            Return ResourceManager.GetString("Received", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Records and Refresh are independent entries that happen to sit next to each other.
    ''' </summary>
    Public Shared ReadOnly Property Records() As String
        Get
            Return ResourceManager.GetString("Records", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Refresh() As String
        Get
            Return ResourceManager.GetString("Refresh", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reject() As String
        Get
            Return ResourceManager.GetString("Reject", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' RepAvg and RepCount are their own entries, separate from the GridSummary and Summary keys.
    ''' </summary>
    Public Shared ReadOnly Property RepAvg() As String
        Get
            Return ResourceManager.GetString("RepAvg", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property RepCount() As String
        Get
            Return ResourceManager.GetString("RepCount", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ReportView, Reports and CalculateReport are three independent keys.
    ''' </summary>
    Public Shared ReadOnly Property ReportView() As String
        Get
            Return ResourceManager.GetString("ReportView", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Reports() As String
        Get
            Return ResourceManager.GetString("Reports", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' RvlAMDisntCurrency is kept exactly as written, including its casing. Only an entry of that
    ''' exact name is found.
    ''' </summary>
    Public Shared ReadOnly Property RvlAMDisntCurrency() As String
        Get
            Return ResourceManager.GetString("RvlAMDisntCurrency", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SalesOrder() As String
        Get
            Return ResourceManager.GetString("SalesOrder", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectCertificate() As String
        Get
            Return ResourceManager.GetString("SelectCertificate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SelectColumns() As String
        Get
            Return ResourceManager.GetString("SelectColumns", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' SendDataTob2b ends in lowercase b2b, and the literal must keep that casing to match its
    ''' entry.
    ''' </summary>
    Public Shared ReadOnly Property SendDataTob2b() As String
        Get
            Return ResourceManager.GetString("SendDataTob2b", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Server() As String
        Get
            Return ResourceManager.GetString("Server", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' SetDefaultOff and SetDefaultOn are separate keys, and each needs its own translation.
    ''' </summary>
    Public Shared ReadOnly Property SetDefaultOff() As String
        Get
            Return ResourceManager.GetString("SetDefaultOff", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SetDefaultOn() As String
        Get
            Return ResourceManager.GetString("SetDefaultOn", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sex() As String
        Get
            Return ResourceManager.GetString("Sex", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Sign() As String
        Get
            Return ResourceManager.GetString("Sign", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Spheres() As String
        Get
            Return ResourceManager.GetString("Spheres", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' State and StateChangeComment are unrelated lookups despite the shared word.
    ''' </summary>
    Public Shared ReadOnly Property State() As String
        Get
            Return ResourceManager.GetString("State", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StateChangeComment() As String
        Get
            Return ResourceManager.GetString("StateChangeComment", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' StatusRows and StatusSelectedRows are two keys. Neither getter formats a row count into the
    ''' text; callers do that if the text needs it.
    ''' </summary>
    Public Shared ReadOnly Property StatusRows() As String
        Get
            Return ResourceManager.GetString("StatusRows", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property StatusSelectedRows() As String
        Get
            Return ResourceManager.GetString("StatusSelectedRows", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Summa and Total are separate entries with no shared text.
    ''' </summary>
    Public Shared ReadOnly Property Summa() As String
        Get
            Return ResourceManager.GetString("Summa", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SummaryAvg() As String
        Get
            Return ResourceManager.GetString("SummaryAvg", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SummaryMax() As String
        Get
            Return ResourceManager.GetString("SummaryMax", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SummaryMin() As String
        Get
            Return ResourceManager.GetString("SummaryMin", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' This property is why every framework type in the class is written as Global.System. Inside
    ''' the class the bare name System refers to this Shared String property, not to the namespace.
    ''' </summary>
    Public Shared ReadOnly Property System() As String
        Get
            Return ResourceManager.GetString("System", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The five System*DeleteNotAllowed keys (AWPDef, DataViewDef, Template, TreeDef,
    ''' UserReportDef) are independent. They parallel the Conf*Del keys without sharing text with
    ''' them.
    ''' </summary>
    Public Shared ReadOnly Property SystemAWPDefDeleteNotAllowed() As String
        Get
            Return ResourceManager.GetString("SystemAWPDefDeleteNotAllowed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SystemDataViewDefDeleteNotAllowed() As String
        Get
            Return ResourceManager.GetString("SystemDataViewDefDeleteNotAllowed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SystemTemplateDeleteNotAllowed() As String
        Get
            Return ResourceManager.GetString("SystemTemplateDeleteNotAllowed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SystemTreeDefDeleteNotAllowed() As String
        Get
            Return ResourceManager.GetString("SystemTreeDefDeleteNotAllowed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property SystemUserReportDefDeleteNotAllowed() As String
        Get
            Return ResourceManager.GetString("SystemUserReportDefDeleteNotAllowed", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Telcell() As String
        Get
            Return ResourceManager.GetString("Telcell", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' TemplateEnabled is a separate entry from Enable, and neither is built from the other.
    ''' </summary>
    Public Shared ReadOnly Property TemplateEnabled() As String
        Get
            Return ResourceManager.GetString("TemplateEnabled", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Today and Yesterday are plain entries with no date computation in their getters.
    ''' </summary>
    Public Shared ReadOnly Property Today() As String
        Get
            Return ResourceManager.GetString("Today", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Total() As String
        Get
            Return ResourceManager.GetString("Total", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TreeDefs() As String
        Get
            Return ResourceManager.GetString("TreeDefs", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property TypeWord() As String
        Get
            Return ResourceManager.GetString("TypeWord", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' The User keys (User, UserActivity, UserName, UserNameWord, UserReportTemplate,
    ''' UserReportTemplates, UserReportsDefinitions, UserScriptsDefinitions, Users) are nine
    ''' separate lookups.
    ''' </summary>
    Public Shared ReadOnly Property User() As String
        Get
            Return ResourceManager.GetString("User", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UserActivity() As String
        Get
            Return ResourceManager.GetString("UserActivity", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UserName() As String
        Get
            Return ResourceManager.GetString("UserName", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UserNameWord() As String
        Get
            Return ResourceManager.GetString("UserNameWord", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UserReportTemplate() As String
        Get
            Return ResourceManager.GetString("UserReportTemplate", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UserReportTemplates() As String
        Get
            Return ResourceManager.GetString("UserReportTemplates", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UserReportsDefinitions() As String
        Get
            Return ResourceManager.GetString("UserReportsDefinitions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property UserScriptsDefinitions() As String
        Get
            Return ResourceManager.GetString("UserScriptsDefinitions", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Users() As String
        Get
            Return ResourceManager.GetString("Users", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' ValueIsNegative returns stored text only. The check it may report on is made elsewhere.
    ''' </summary>
    Public Shared ReadOnly Property ValueIsNegative() As String
        Get
            Return ResourceManager.GetString("ValueIsNegative", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property ViewAttachments() As String
        Get
            Return ResourceManager.GetString("ViewAttachments", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property WebSite() As String
        Get
            Return ResourceManager.GetString("WebSite", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' Workstation is read like every other key. A culture missing it falls back to the neutral
    ''' text.
    ''' </summary>
    Public Shared ReadOnly Property Workstation() As String
        Get
            Return ResourceManager.GetString("Workstation", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Yes() As String
        Get
            Return ResourceManager.GetString("Yes", resourceCulture)
        End Get
    End Property

    Public Shared ReadOnly Property Yesterday() As String
        Get
            Return ResourceManager.GetString("Yesterday", resourceCulture)
        End Get
    End Property

    ''' <summary>
    ''' b2bPurchaseOrders comes last because ordinal order places lowercase letters after all
    ''' uppercase ones. A new key starting with a lowercase letter belongs after it.
    ''' </summary>
    Public Shared ReadOnly Property b2bPurchaseOrders() As String
        Get
            Return ResourceManager.GetString("b2bPurchaseOrders", resourceCulture)
        End Get
    End Property
End Class
