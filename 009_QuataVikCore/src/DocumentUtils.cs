/*
 * Turns directory log and document log operation codes into the localized text for each log entry,
 * with one switch per enum.
 */
namespace QuataVik.Core
{
    public static class DocumentUtils
    {
        /// <summary>
        /// Values without a case here yield the unlocalized text "Unknown". Imported maps to the
        /// DocImported resource and GroupEdited to GroupEditing.
        /// </summary>
        public static string DecodeDirectoriesLog(DirectoriesLogOp Op)
        {
            switch (Op)
            {
                case DirectoriesLogOp.Created:
                    return Resources.Created;
                case DirectoriesLogOp.Edited:
                    return Resources.Edited;
                case DirectoriesLogOp.Converted:
                    return Resources.Converted;
                case DirectoriesLogOp.Imported:
                    return Resources.DocImported;
                case DirectoriesLogOp.EditedOnlyCodeOfDirectories:
                    return Resources.EditedCodeOfDirectories;
                case DirectoriesLogOp.VersionUpgraded:
                    return Resources.VersionUpgraded;
                case DirectoriesLogOp.GroupEdited:
                    return Resources.GroupEditing;
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// Shares the Created, Edited, Converted, Imported, EditedOnlyCodeOfDirectories and
        /// VersionUpgraded texts with the directory log, so changing one of those resources changes
        /// both. Processed shows MadeProcessed, OrderNumberChanged shows DayOrderNumberChanged, and
        /// unmatched values give "Unknown".
        /// </summary>
        public static string DecodeDocLog(DocumentLogOp Op)
        {
            switch (Op)
            {
                case DocumentLogOp.Created:
                    return Resources.Created;
                case DocumentLogOp.Edited:
                    return Resources.Edited;
                case DocumentLogOp.Converted:
                    return Resources.Converted;
                case DocumentLogOp.Imported:
                    return Resources.DocImported;
                case DocumentLogOp.MadeDraft:
                    return Resources.MadeDraft;
                case DocumentLogOp.Processed:
                    return Resources.MadeProcessed;
                case DocumentLogOp.ExportedToBank:
                    return Resources.ExportedToBank;
                case DocumentLogOp.EntriesDeleted:
                    return Resources.EntriesDeleted;
                case DocumentLogOp.SystemEntriesGenerated:
                    return Resources.SystemEntriesGenerated;
                case DocumentLogOp.EditedOnlyCodeOfDirectories:
                    return Resources.EditedCodeOfDirectories;
                case DocumentLogOp.OrderNumberChanged:
                    return Resources.DayOrderNumberChanged;
                case DocumentLogOp.VersionUpgraded:
                    return Resources.VersionUpgraded;
                case DocumentLogOp.ExportedToXML:
                    return Resources.ExportedToXML;
                case DocumentLogOp.DateChanged:
                    return Resources.DateChanged;
                case DocumentLogOp.Deleted:
                    return Resources.Deleted;
                default:
                    return "Unknown";
            }
        }
    }
}
