/*
 * Records audit changes as history entries inside a zip archive and derives per-user permission
 * counters for an assessment. Each writer in CSV and Merge reads its entry's bytes into a
 * MemoryStream, deletes the entry, builds new text, encodes it with code page 1252 and adds the
 * entry again. CSV writers keep one semicolon-separated file per data kind and add rows after the
 * old content. Merge writers put a framed block before the old text of the one entry named by
 * HistoryLogNameInZip. Permission output and PermissionCounters read the static dictionaries
 * DictUsers, DictUsergroups and DictUsergroupUsers, which must be filled first.
 */
using AuditData.DatastoreItems.Adaptions;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using auditDAO.Records;
using dorvitec;
using ICSharpCode.SharpZipLib.Zip;
using NLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace AMEngine.Helper
{
    public partial class ContainerFunctions
    {
        /// <summary>
        /// Groups the history writers: CSV for per-kind tables and Merge for the running text log,
        /// plus a cleanup of permissions. It has no state of its own. The nested classes each hold
        /// a logger, and Merge holds the shared entry name.
        /// </summary>
        public class HistoryWriter
        {
            # region Logging Permissions
            /// <summary>
            /// Filters the permissions of every item in the series in place. A permission survives
            /// only when it is an EditVariablePermission whose LegitimatedID matches the ID of a
            /// record in poC.UserRecords (for ByUser) or poC.UsergroupRecords (for ByUsergroup).
            /// Every other permission is removed, including any permission of another class or
            /// another legitimation type. Example: an item holding an EditVariablePermission for a
            /// listed user and one for an unlisted group keeps only the first.
            /// </summary>
            public static void RemoveNonExistingLegitimatedIDs(AuditData.Merge.Series.PermissionsSeries prPermissionSet, AuditHandler.Container poC)
            {
                // Remove permissions from items with a users or usergroup assignment 
                // the assigned id is not part of this assessment.
                // This could happen, when a user or usergroup is deleted from the
                // assessment.
                foreach (AuditData.Merge.Actions.BaseAction item in prPermissionSet.Actions)
                {
                    // Removals are collected per item instead of being made inside the inner
                    // foreach, because changing a collection while enumerating it makes standard
                    // .NET enumerators throw InvalidOperationException.
                    List<AuditData.Permissions.BasePermission> loRemovedPermissionsList = new List<AuditData.Permissions.BasePermission>();
                    foreach (AuditData.Permissions.BasePermission lePermission in item.Item.Permissions)
                    {
                        // Starts as true, which here means the permission is marked for removal.
                        // Only a match found below switches it to false and keeps the permission.
                        var lbValidEntry = true;
                        // Only EditVariablePermission objects can pass the check. For any other
                        // permission class the flag stays true.
                        if (lePermission is AuditData.Permissions.EditVariablePermission)
                             { 
                            if (lePermission.LegitimationType ==
                               AuditData.Permissions.LegitimationTypes.ByUser)
                            {
                                // Variable zugeordnet
                                foreach (UsersRecord userRecord in poC.UserRecords)
                                {
                                    // Compares each user record's ID with Equals and stops at the
                                    // first match. The search is linear in the number of user
                                    // records and is repeated for every permission.
                                    if (lePermission.LegitimatedID.Equals(userRecord.ID))
                                    {
                                        lbValidEntry = false;
                                        break;
                                    }
                                }
                            }
                            else if (lePermission.LegitimationType ==
                                AuditData.Permissions.LegitimationTypes.ByUsergroup)
                            {
                                // Variable zugeordnet
                                foreach (UsergroupsRecord usergroupRecord in poC.UsergroupRecords)
                                {
                                    // Same linear search, over the usergroup records. A
                                    // ByUsergroup permission is never checked against user
                                    // records, so a user ID stored as a group ID finds no match
                                    // and is removed.
                                    if (lePermission.LegitimatedID.Equals(usergroupRecord.ID))
                                    {
                                        lbValidEntry = false;
                                        break;
                                    }
                                }
                            }
                        }
                        // A permission still flagged here is either not an EditVariablePermission
                        // or had no matching record.
                        if (lbValidEntry)
                        {
                            loRemovedPermissionsList.Add(lePermission);
                        }
                    }
                    foreach (AuditData.Permissions.BasePermission lePermission in loRemovedPermissionsList)
                    {
                        // Runs after the enumeration of the item's permissions has finished, so
                        // removing here does not disturb that loop.
                        item.Item.Permissions.Remove(lePermission);
                    }
                }
            }

            # endregion

            /// <summary>
            /// Writes one CSV entry per data kind: values, notes, sections, references,
            /// permissions, hide flags and efforts. Each public writer takes either a MergeResult,
            /// whose UpdatedItems become rows, or an archive list that is used only when the
            /// MergeResult is null. Archive rows mostly carry the marker GELÖSCHT instead of a
            /// value. Fields are double-quoted and separated by semicolons, and a header row is
            /// written only when the entry does not exist yet.
            /// </summary>
            public class CSV
            {
                # region WriteCSV Log
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="poAVRL"></param>
                /// <param name="psWinUser"></param>
                public static void WriteValuesLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    List<AuditHandler.Archive.ArchiveValueRecord> poAVRL, string psWinUser)
                {
                    // The same name is used to find, delete and re-add the entry. Changing it
                    // starts a new file in the zip and leaves the old entry where it is.
                    string sHistoryLogNameInZip = "Werte.csv";

                    #region Vars
                    // Stays empty unless an existing entry is extracted. If the entry exists but
                    // GetEntry returns null, this empty stream goes to the append path, and the
                    // new rows are added without a header row and without the existing content.
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbWriteCSVLog = false;
                    StringBuilder log = new StringBuilder();
                    // Computed once per call, so every row written in this call shares the same
                    // first column. The pattern gives year, month and day separated by dots, then
                    // a 24-hour time to the minute.
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    // Shared by all branches, but each branch assigns it before use, so no value
                    // carries over from one row to the next.
                    string lsValue = string.Empty;
                    #endregion

                    // Prüfen, ob die CSV Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, sHistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, sHistoryLogNameInZip);
                        // When EntryExists reports the entry but GetEntry returns null, nothing is
                        // extracted or deleted and lbWriteCSVLog stays false, so the append path
                        // runs with an empty stream.
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            // es muss also kein CSV File erstellt werden, nur vorhandenes ergänzen
                            lbWriteCSVLog = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        // es muss also CSV File erstellt werden, sowie die Legenden geschrieben werden
                        log.AppendLine("\"Aktualisiert am\";\"ID\";\"Frage/Name\";\"Wert\";\"Geändert von\";\"Geändert am\"");
                        // Marks the fresh-file path: at the end the header and rows are added as a
                        // new entry instead of being joined to extracted content.
                        lbWriteCSVLog = true;
                    }

                    #region DataValues in memorystream schreiben
                    // The merge result takes precedence: when it is non-null the archive list is
                    // ignored, even if one is supplied. When both are null, a new file gets only
                    // the header row and an existing file gets no new rows, but the entry is still
                    // deleted and re-added.
                    if (poMergeResult != null)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Exact runtime type comparison, so a subclass of one of the four
                            // variable types matches none of the branches. Such items produce no
                            // row, and items of any other type are skipped as well.
                            if (leItem.GetType() == typeof(StringVariableItem))
                            {
                                StringVariableItem loItem = (StringVariableItem)leItem;
                                // A missing assignment and a null value both give the placeholder
                                // {nicht beantwortet}, so an unanswered question and a cleared
                                // answer look the same in the file.
                                if (loItem.Assignment == null || loItem.Assignment.Value == null)
                                {
                                    lsValue = "{nicht beantwortet}";
                                }
                                else
                                {
                                    // Double quotes inside the text become apostrophes, so the
                                    // value cannot close its quoted CSV field early. The numeric,
                                    // boolean and date branches write their ToString output
                                    // without this replacement.
                                    lsValue = Convert.ToString(loItem.Assignment.Value).Replace("\"", "'");
                                }
                                // Builds the row in the order of the six header columns. The third
                                // column joins the last dotted segment of the root node's string
                                // with the node type string from its last dot onward. For example,
                                // root 'Ns.Chapter' and type 'Ns.Question' give 'Chapter.Question:
                                // ' followed by the displayable name. The node type string needs
                                // at least one dot, because a LastIndexOf result of -1 makes
                                // Substring throw. The root node does not need one, because -1 + 1
                                // yields the whole string.
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + lsValue + "\";\"" + loItem.ValueModifyWinLogin + "\";\"" + loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                            }
                            else if (leItem.GetType() == typeof(NumericVariableItem))
                            {
                                NumericVariableItem loItem = (NumericVariableItem)leItem;
                                if (loItem.Assignment == null || loItem.Assignment.Value == null)
                                {
                                    lsValue = "{nicht beantwortet}";
                                }
                                else
                                {
                                    // For .NET numeric types, ToString uses the current culture,
                                    // so the decimal separator in the file depends on the machine
                                    // that writes it.
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + lsValue + "\";\"" + loItem.ValueModifyWinLogin + "\";\"" + loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                            }
                            else if (leItem.GetType() == typeof(BooleanVariableItem))
                            {
                                BooleanVariableItem loItem = (BooleanVariableItem)leItem;
                                if (loItem.Assignment == null || loItem.Assignment.Value == null)
                                {
                                    lsValue = "{nicht beantwortet}";
                                }
                                else
                                {
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + lsValue + "\";\"" + loItem.ValueModifyWinLogin + "\";\"" + loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                            }
                            else if (leItem.GetType() == typeof(DateTimeVariableItem))
                            {
                                DateTimeVariableItem loItem = (DateTimeVariableItem)leItem;
                                if (loItem.Assignment == null || loItem.Assignment.Value == null)
                                {
                                    lsValue = "{nicht beantwortet}";
                                }
                                else
                                {
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + lsValue + "\";\"" + loItem.ValueModifyWinLogin + "\";\"" + loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                            };
                        }
                    }
                    else if (poAVRL != null)
                    {
                        // Archive branch: each record's Item is classified the same way as merge
                        // items. The last two columns are the psWinUser argument and the current
                        // time, not the item's stored modifier and modification time.
                        foreach (AuditHandler.Archive.ArchiveValueRecord leItem in poAVRL)
                        {
                            if (leItem.Item.GetType() == typeof(StringVariableItem))
                            {
                                StringVariableItem loItem = (StringVariableItem)leItem.Item;
                                if (loItem.Assignment == null || loItem.Assignment.Value == null)
                                {
                                    lsValue = "{nicht beantwortet}";
                                }
                                else
                                {
                                    lsValue = Convert.ToString(loItem.Assignment.Value).Replace("\"", "'");
                                }
                                // DateTime.Now is read again for every row, so if the minute
                                // changes during the loop, the last column can differ from the
                                // first-column stamp taken at the start of the call.
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + lsValue + "\";\"" + psWinUser + "\";\"" + DateTime.Now.ToString("yyyy.MM.dd HH:mm") + "\"");
                            }
                            else if (leItem.Item.GetType() == typeof(NumericVariableItem))
                            {
                                NumericVariableItem loItem = (NumericVariableItem)leItem.Item;
                                if (loItem.Assignment == null || loItem.Assignment.Value == null)
                                {
                                    lsValue = "{nicht beantwortet}";
                                }
                                else
                                {
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + lsValue + "\";\"" + psWinUser + "\";\"" + DateTime.Now.ToString("yyyy.MM.dd HH:mm") + "\"");
                            }
                            else if (leItem.Item.GetType() == typeof(BooleanVariableItem))
                            {
                                BooleanVariableItem loItem = (BooleanVariableItem)leItem.Item;
                                if (loItem.Assignment == null || loItem.Assignment.Value == null)
                                {
                                    lsValue = "{nicht beantwortet}";
                                }
                                else
                                {
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + lsValue + "\";\"" + psWinUser + "\";\"" + DateTime.Now.ToString("yyyy.MM.dd HH:mm") + "\"");
                            }
                            else if (leItem.Item.GetType() == typeof(DateTimeVariableItem))
                            {
                                DateTimeVariableItem loItem = (DateTimeVariableItem)leItem.Item;
                                if (loItem.Assignment == null || loItem.Assignment.Value == null)
                                {
                                    lsValue = "{nicht beantwortet}";
                                }
                                else
                                {
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + lsValue + "\";\"" + psWinUser + "\";\"" + DateTime.Now.ToString("yyyy.MM.dd HH:mm") + "\"");
                            };
                        }

                    };

                    // write history string into binary stream 
                    byte[] lbyteValues = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    // New file: the header plus rows become the whole entry. Existing file: the
                    // extracted bytes are joined with the new rows, with the old content first.
                    if (lbWriteCSVLog)
                    {
                        // zip new entry of merge log
                        SharpZip.AddEntryBytes(poZipFile, sHistoryLogNameInZip, lbyteValues);
                    }
                    else
                    {
                        // add entry of merge result
                        AppendCSVEntry2Zip(poZipFile, sHistoryLogNameInZip, loMStream, lbyteValues);
                    };
                    moLogger.Debug("WriteCSVLog: EndOfLog - Values");
                    #endregion
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="poANRL"></param>
                /// <param name="psWinUser"></param>
                public static void WriteNotesLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    List<AuditHandler.Archive.ArchiveNoteRecord> poANRL, string psWinUser)
                {
                    // Notes file: one row per updated item with its note text. For archive
                    // records, the row carries the marker GELÖSCHT together with psWinUser and the
                    // current time.
                    string sHistoryLogNameInZip = "Notizen.csv";

                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbWriteCSVLog = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die CSV Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, sHistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, sHistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            // es muss also kein CSV File erstellt werden, nur vorhandenes ergänzen
                            lbWriteCSVLog = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        // es muss also CSV File erstellt werden, sowie die Legenden geschrieben werden
                        log.AppendLine("\"Aktualisiert am\";\"ID\";\"Frage/Name\";\"Notiz\";\"Geändert von\";\"Geändert am\"");
                        lbWriteCSVLog = true;
                    }

                    #region DataValues in memorystream schreiben
                    if (poMergeResult != null)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Reads leItem.Note.Text without a null check, so every updated item
                            // passed here needs a Note with non-null Text. Quotes in the text
                            // become apostrophes so the field stays closed.
                            log.AppendLine("\"" + lsTimeStamp + "\";\"" + leItem.Key.ToString() + "\";\"" + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + "\";\"" + leItem.Note.Text.Replace("\"", "'") + "\";\"" + leItem.NoteModifyWinLogin + "\";\"" + leItem.NoteModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                        };
                    }
                    else if (poANRL != null)
                    {
                        foreach (AuditHandler.Archive.ArchiveNoteRecord leItem in poANRL)
                        {
                            // Archive note records contribute no text. The note column is the
                            // fixed marker GELÖSCHT, and the user and time columns come from
                            // psWinUser and DateTime.Now.
                            log.AppendLine("\"" + lsTimeStamp + "\";\"" + leItem.Item.Key.ToString() + "\";\"" + Convert.ToString(leItem.Item.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.Item.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.Item.GetNodeType()).Substring(Convert.ToString(leItem.Item.GetNodeType()).LastIndexOf(".")) + ": " + leItem.Item.GetDisplayableName() + "\";\"" + "GELÖSCHT" + "\";\"" + psWinUser + "\";\"" + DateTime.Now.ToString("yyyy.MM.dd HH:mm") + "\"");
                        };
                    };

                    // write history string into binary stream 
                    byte[] lbyteNotes = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    // Same choice as in the values writer between adding a new notes entry and
                    // appending to the extracted one.
                    if (lbWriteCSVLog)
                    {
                        // zip new entry of merge log
                        SharpZip.AddEntryBytes(poZipFile, sHistoryLogNameInZip, lbyteNotes);
                    }
                    else
                    {
                        // add entry of merge result
                        AppendCSVEntry2Zip(poZipFile, sHistoryLogNameInZip, loMStream, lbyteNotes);
                    };
                    moLogger.Debug("WriteCSVLog: EndOfLog - Notes");
                    #endregion
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="poAANRL"></param>
                public static void WriteAdaptionNodesLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    List<AuditHandler.Archive.ArchiveAdaptionNodeRecord> poAANRL = null)
                {
                    // Sections file: only AdaptionParagraphItem items produce rows. Every other
                    // item type in the merge result or archive list is skipped.
                    string sHistoryLogNameInZip = "Abschnitte.csv";

                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbWriteCSVLog = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die CSV Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, sHistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, sHistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            // es muss also kein CSV File erstellt werden, nur vorhandenes ergänzen
                            lbWriteCSVLog = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        // es muss also CSV File erstellt werden, sowie die Legenden geschrieben werden
                        log.AppendLine("\"Aktualisiert am\";\"ID\";\"Frage/Name\";\"Überabeitung\";\"Editiert von\";\"Editiert am\"");
                        lbWriteCSVLog = true;
                    }

                    #region DataValues in memorystream schreiben
                    // Declared once for the method and cleared at the start of each paragraph
                    // item, so text from one paragraph never leaks into the next row.
                    string lsValue = String.Empty;
                    if (poMergeResult != null)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Equals on the runtime type is an exact match, so subclasses of
                            // AdaptionParagraphItem are skipped.
                            if (leItem.GetType().Equals(typeof(AdaptionParagraphItem)))
                            {
                                AdaptionParagraphItem loItem = (AdaptionParagraphItem)leItem;
                                lsValue = String.Empty;
                                // Joins the text of every PargraphAdaption with ', '. The
                                // IsNullOrEmpty test adds a separator only when the accumulated
                                // text is already non-empty. Example: texts A, a table and B give
                                // 'A, B'; texts '' and B give just 'B'.
                                foreach (BaseAdaption loAdaption in loItem.Adaptions)
                                {
                                    if (loAdaption.GetType().Equals(typeof(PargraphAdaption)))
                                    {
                                        if (!String.IsNullOrEmpty(lsValue))
                                        {
                                            lsValue += ", ";
                                        }
                                        lsValue += ((PargraphAdaption)loAdaption).Text.Replace("\"", "'");
                                    }
                                    else if (loAdaption.GetType().Equals(typeof(TableAdaption)))
                                    {
                                        // Table adaptions add nothing to the cell. This continue
                                        // has the same effect as an empty branch, and any other
                                        // adaption type is ignored as well.
                                        continue;
                                    };
                                }
                                // A deleted paragraph keeps its collected text and gets the marker
                                // added. No text gives 'GELÖSCHT', and text 'A, B' gives 'A, B -
                                // GELÖSCHT'.
                                if (loItem.DeletedState)
                                {
                                    if (String.IsNullOrEmpty(lsValue))
                                    { lsValue = "GELÖSCHT"; }
                                    else { lsValue += " - GELÖSCHT"; };
                                }
                                // Unlike the values writer, the last two columns come from the
                                // paragraph item's own ModifyWinLogin and ModifyDate.
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + lsValue + "\";\"" + loItem.ModifyWinLogin + "\";\"" + loItem.ModifyDate.ToString("yyyy.MM.dd HH:mm") + "\"");
                            };
                        }
                    }
                    else if (poAANRL != null)
                    {
                        // Archive branch for sections. This method has no user parameter, so the
                        // row keeps the item's own ModifyWinLogin and ModifyDate, and only the
                        // value column is replaced by GELÖSCHT.
                        foreach (AuditHandler.Archive.ArchiveAdaptionNodeRecord leItem in poAANRL)
                        {
                            if (leItem.Item.GetType().Equals(typeof(AdaptionParagraphItem)))
                            {
                                AdaptionParagraphItem loItem = (AdaptionParagraphItem)leItem.Item;
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + "GELÖSCHT" + "\";\"" + loItem.ModifyWinLogin + "\";\"" + loItem.ModifyDate.ToString("yyyy.MM.dd HH:mm") + "\"");
                            };
                        }
                    };

                    // write history string into binary stream 
                    byte[] lbyteAdaptioNodes = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbWriteCSVLog)
                    {
                        // zip new entry of merge log
                        SharpZip.AddEntryBytes(poZipFile, sHistoryLogNameInZip, lbyteAdaptioNodes);
                    }
                    else
                    {
                        // add entry of merge result
                        AppendCSVEntry2Zip(poZipFile, sHistoryLogNameInZip, loMStream, lbyteAdaptioNodes);
                    };
                    moLogger.Debug("WriteCSVLog: EndOfLog - AdaptionNodes");
                    #endregion
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="poAERRL"></param>
                /// <param name="psWinUser"></param>
                public static void WriteExternalReferencesLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    List<AuditHandler.Archive.ArchiveExternalReferenceRecord> poAERRL, string psWinUser)
                {
                    // References file: one row per updated item listing its references, or one
                    // GELÖSCHT row per archive record.
                    string sHistoryLogNameInZip = "ExterneReferenzen.csv";

                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbWriteCSVLog = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die CSV Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, sHistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, sHistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            // es muss also kein CSV File erstellt werden, nur vorhandenes ergänzen
                            lbWriteCSVLog = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        // es muss also CSV File erstellt werden, sowie die Legenden geschrieben werden
                        log.AppendLine("\"Aktualisiert am\";\"ID\";\"Frage/Name\";\"Referenz\";\"Geändert von\";\"Geändert am\"");
                        lbWriteCSVLog = true;
                    }

                    #region DataValues in memorystream schreiben
                    if (poMergeResult != null)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Created fresh for each item, so an item without references, or with
                            // an empty reference list, gets an empty reference cell.
                            string lsRefs = string.Empty;
                            // Items without ExternalReferences are logged with an empty reference
                            // field, as in the merge log variant.
                            if (leItem.ExternalReferences != null)
                            foreach (AuditData.UserReference loRef in leItem.ExternalReferences.References)
                            {
                                if (!String.IsNullOrEmpty(lsRefs))
                                {
                                    lsRefs += ", ";
                                };
                                // Each reference is written as 'Name -> ReferenceString', and
                                // references are joined with ', '. For example, references R1 -> x
                                // and R2 -> y give 'R1 -> x, R2 -> y'. Quotes in either part
                                // become apostrophes.
                                lsRefs += (loRef.Name + " -> " + loRef.ReferenceString).Replace("\"", "'");
                            }
                            // The last two columns use the references' own modifier and
                            // modification time, which can differ from the value or note
                            // modification data of the same item.
                            log.AppendLine("\"" + lsTimeStamp + "\";\"" + leItem.Key.ToString() + "\";\"" + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + "\";\"" + lsRefs + "\";\"" + leItem.ExternalReferencesModifyWinLogin + "\";\"" + leItem.ExternalReferencesModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                        };
                    }
                    else if (poAERRL != null)
                    {
                        // Archive references get the marker GELÖSCHT, with psWinUser and the
                        // current time in the last two columns.
                        foreach (AuditHandler.Archive.ArchiveExternalReferenceRecord leItem in poAERRL)
                        {
                            log.AppendLine("\"" + lsTimeStamp + "\";\"" + leItem.Item.Key.ToString() + "\";\"" + Convert.ToString(leItem.Item.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.Item.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.Item.GetNodeType()).Substring(Convert.ToString(leItem.Item.GetNodeType()).LastIndexOf(".")) + ": " + leItem.Item.GetDisplayableName() + "\";\"" + "GELÖSCHT" + "\";\"" + psWinUser + "\";\"" + DateTime.Now.ToString("yyyy.MM.dd HH:mm") + "\"");
                        }
                    }

                    // write history string into binary stream 
                    byte[] lbyteExternalReferences = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbWriteCSVLog)
                    {
                        // zip new entry of merge log
                        SharpZip.AddEntryBytes(poZipFile, sHistoryLogNameInZip, lbyteExternalReferences);
                    }
                    else
                    {
                        // add entry of merge result
                        AppendCSVEntry2Zip(poZipFile, sHistoryLogNameInZip, loMStream, lbyteExternalReferences);
                    };
                    moLogger.Debug("WriteCSVLog: EndOfLog - ExternalReferences");
                    #endregion
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="poBIL"></param>
                public static void WritePermissionsLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    List<AuditData.DatastoreItems.BaseItem> poBIL = null)
                {
                    // The permissions file has only four columns and no modifier or modification
                    // time, so its rows are shorter than those in the other files.
                    string sHistoryLogNameInZip = "Berechtigungen.csv";

                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbWriteCSVLog = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die CSV Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, sHistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, sHistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            // es muss also kein CSV File erstellt werden, nur vorhandenes ergänzen
                            lbWriteCSVLog = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        // es muss also CSV File erstellt werden, sowie die Legenden geschrieben werden
                        log.AppendLine("\"Aktualisiert am\";\"ID\";\"Frage/Name\";\"Berechtigungen\"");
                        lbWriteCSVLog = true;
                    }

                    // Assigned for every merge item before use. The archive branch does not touch
                    // it.
                    string lsPermissions;
                    #region DataValues in memorystream schreiben
                    if (poMergeResult != null)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            string sUsers = String.Empty;
                            string sUserGroups = string.Empty;
                            // Splits the item's permissions into a user list and a group list.
                            // Every permission whose type is not ByUser goes to the group branch,
                            // so any further legitimation type is looked up in DictUsergroups.
                            foreach (AuditData.Permissions.BasePermission lePermission in leItem.Permissions)
                            {
                                if (lePermission.LegitimationType.Equals(
                                    AuditData.Permissions.LegitimationTypes.ByUser))
                                {
                                    // The dictionary indexer throws KeyNotFoundException for an ID
                                    // that is not a key, so every user ID in a permission must be
                                    // present in DictUsers. The null check below only catches a
                                    // key stored with a null record.
                                    UsersRecord loUR = ContainerFunctions.DictUsers[lePermission.LegitimatedID];
                                    if (loUR != null)
                                    {
                                        if (string.IsNullOrEmpty(sUsers))
                                        {
                                            // The first user gets the 'Benutzer: ' prefix, and
                                            // each user is written as 'Name;WinLogin'. The
                                            // semicolon stays inside the quoted cell. Example:
                                            // users N1/L1 and N2/L2 give 'Benutzer: N1;L1, N2;L2'.
                                            sUsers = "Benutzer: " + string.Format("{0};{1}", loUR.Name, loUR.WinLogin);
                                        }
                                        else
                                        {
                                            sUsers += ", " + string.Format("{0};{1}", loUR.Name, loUR.WinLogin);
                                        }
                                    };
                                }
                                else
                                {
                                    // Same requirement for groups: the ID must be a key in
                                    // DictUsergroups, or the lookup throws.
                                    UsergroupsRecord loUGR = ContainerFunctions.DictUsergroups[lePermission.LegitimatedID];
                                    if (loUGR != null)
                                    {
                                        if (String.IsNullOrEmpty(sUserGroups))
                                        {
                                            // Group names follow a single 'Gruppe(n): ' prefix and
                                            // are separated by ', '.
                                            sUserGroups = "Gruppe(n): " + loUGR.Name;
                                        }
                                        else
                                        {
                                            sUserGroups += ", " + loUGR.Name;
                                        }
                                    }
                                }
                            }
                            // The two parts are joined with one space. A row with users but no
                            // groups ends with a trailing space, and a row with neither is just '
                            // '.
                            lsPermissions = sUsers + " " + sUserGroups;

                            // Trim turns the lone space of an item with no resolved permissions
                            // into an empty string, which is printed as KEINE BERECHTIGUNG.
                            // Otherwise the untrimmed combination is written.
                            log.AppendLine("\"" + lsTimeStamp + "\";\"" + leItem.Key.ToString() + "\";\"" + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + "\";\"" + (lsPermissions.Trim().Equals("") ? "KEINE BERECHTIGUNG" : lsPermissions) + "\"");
                        }
                    }
                    else if (poBIL != null)
                    {
                        // The archive branch takes plain items (poBIL) rather than archive
                        // records, and writes GELÖSCHT in the permissions column.
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poBIL)
                        {
                            log.AppendLine("\"" + lsTimeStamp + "\";\"" + leItem.Key.ToString() + "\";\"" + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + "\";\"" + "GELÖSCHT" + "\"");
                        }
                    };

                    // write history string into binary stream 
                    byte[] lbyteExternalReferences = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbWriteCSVLog)
                    {
                        // zip new entry of merge log
                        SharpZip.AddEntryBytes(poZipFile, sHistoryLogNameInZip, lbyteExternalReferences);
                    }
                    else
                    {
                        // add entry of merge result
                        AppendCSVEntry2Zip(poZipFile, sHistoryLogNameInZip, loMStream, lbyteExternalReferences);
                    };
                    moLogger.Debug("WriteCSVLog: EndOfLog - Permissions");
                    #endregion
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="poAAFRL"></param>
                /// <param name="psWinUser"></param>
                public static void WriteAdaptionFlagsLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    List<AuditHandler.Archive.ArchiveAdaptionFlagRecord> poAAFRL, string psWinUser)
                {
                    // Hide-flag file: one row per updated item showing whether HideInDocumentFlag
                    // is set (Ja or Nein), or GELÖSCHT for archive records.
                    string sHistoryLogNameInZip = "Ausblendungen.csv";

                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbWriteCSVLog = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die CSV Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, sHistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, sHistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            // es muss also kein CSV File erstellt werden, nur vorhandenes ergänzen
                            lbWriteCSVLog = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        // es muss also CSV File erstellt werden, sowie die Legenden geschrieben werden
                        log.AppendLine("\"Aktualisiert am\";\"ID\";\"Frage/Name\";\"Ausgeblendet\";\"Geändert von\";\"Geändert am\"");
                        lbWriteCSVLog = true;
                    }

                    #region DataValues in memorystream schreiben
                    if (poMergeResult != null)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // AdaptionFlags is dereferenced without a null check, so every updated
                            // item passed here needs one. The modifier and time columns come from
                            // the flags' own modification data.
                            log.AppendLine("\"" + lsTimeStamp + "\";\"" + leItem.Key.ToString() + "\";\"" + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + "\";\"" + ((leItem.AdaptionFlags.HideInDocumentFlag) ? "Ja" : "Nein") + "\";\"" + leItem.AdaptionFlagsModifyWinLogin + "\";\"" + leItem.AdaptionFlagsModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                        }
                    }
                    else if (poAAFRL != null)
                    {
                        foreach (AuditHandler.Archive.ArchiveAdaptionFlagRecord leItem in poAAFRL)
                        {
                            // Archive rows use psWinUser and the current time, as the values,
                            // notes and references writers do.
                            log.AppendLine("\"" + lsTimeStamp + "\";\"" + leItem.Item.Key.ToString() + "\";\"" + Convert.ToString(leItem.Item.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.Item.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.Item.GetNodeType()).Substring(Convert.ToString(leItem.Item.GetNodeType()).LastIndexOf(".")) + ": " + leItem.Item.GetDisplayableName() + "\";\"" + "GELÖSCHT" + "\";\"" + psWinUser + "\";\"" + DateTime.Now.ToString("yyyy.MM.dd HH:mm") + "\"");
                        };
                    };

                    // write history string into binary stream 
                    byte[] lbyteAdaptionFlags = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbWriteCSVLog)
                    {
                        // zip new entry of merge log
                        SharpZip.AddEntryBytes(poZipFile, sHistoryLogNameInZip, lbyteAdaptionFlags);
                    }
                    else
                    {
                        // add entry of merge result
                        AppendCSVEntry2Zip(poZipFile, sHistoryLogNameInZip, loMStream, lbyteAdaptionFlags);
                    };
                    moLogger.Debug("WriteCSVLog: EndOfLog - AdaptionFlags");
                    #endregion
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                public static void WritePredictedEffortsLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult)
                {
                    // Effort file: it has no archive variant. It writes the predicted hours of the
                    // four variable item types and skips every other item.
                    string sHistoryLogNameInZip = "Aufwände.csv";

                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbWriteCSVLog = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die CSV Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, sHistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, sHistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            // es muss also kein CSV File erstellt werden, nur vorhandenes ergänzen
                            lbWriteCSVLog = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        // es muss also CSV File erstellt werden, sowie die Legenden geschrieben werden
                        log.AppendLine("\"Aktualisiert am\";\"ID\";\"Frage/Name\";\"Aufwand\";\"Geändert von\";\"Geändert am\"");
                        lbWriteCSVLog = true;
                    }

                    #region DataValues in memorystream schreiben
                    // A null merge result adds no rows, but the entry is still rewritten, with
                    // just the header row when it is new.
                    if (poMergeResult != null)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            if (leItem.GetType() == typeof(StringVariableItem))
                            {
                                StringVariableItem loItem = (StringVariableItem)leItem;
                                // PredictedEffortHours is rounded to two decimals before ToString,
                                // so 1.2345 becomes 1.23, and the decimal separator follows the
                                // current culture. The modifier and time columns reuse the value
                                // modification data.
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + Math.Round(loItem.PredictedEffortHours, 2).ToString() + "\";\"" + loItem.ValueModifyWinLogin + "\";\"" + loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                            }
                            else if (leItem.GetType() == typeof(NumericVariableItem))
                            {
                                NumericVariableItem loItem = (NumericVariableItem)leItem;
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + Math.Round(loItem.PredictedEffortHours, 2).ToString() + "\";\"" + loItem.ValueModifyWinLogin + "\";\"" + loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                            }
                            else if (leItem.GetType() == typeof(BooleanVariableItem))
                            {
                                BooleanVariableItem loItem = (BooleanVariableItem)leItem;
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + Math.Round(loItem.PredictedEffortHours, 2).ToString() + "\";\"" + loItem.ValueModifyWinLogin + "\";\"" + loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                            }
                            else if (leItem.GetType() == typeof(DateTimeVariableItem))
                            {
                                DateTimeVariableItem loItem = (DateTimeVariableItem)leItem;
                                log.AppendLine("\"" + lsTimeStamp + "\";\"" + loItem.Key.ToString() + "\";\"" + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + "\";\"" + Math.Round(loItem.PredictedEffortHours, 2).ToString() + "\";\"" + loItem.ValueModifyWinLogin + "\";\"" + loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + "\"");
                            };
                        }
                    };

                    // write history string into binary stream 
                    byte[] lbyteAdaptionFlags = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbWriteCSVLog)
                    {
                        // zip new entry of merge log
                        SharpZip.AddEntryBytes(poZipFile, sHistoryLogNameInZip, lbyteAdaptionFlags);
                    }
                    else
                    {
                        // add entry of merge result
                        AppendCSVEntry2Zip(poZipFile, sHistoryLogNameInZip, loMStream, lbyteAdaptionFlags);
                    };
                    moLogger.Debug("WriteCSVLog: EndOfLog - PredictedEfforts");
                    #endregion
                }


                /// <param name="poZipFile"></param>
                /// <param name="psFileInZip"></param>
                /// <param name="poMStream"></param>
                /// <param name="pbyteNewBuffer"></param>
                private static void AppendCSVEntry2Zip(ZipFile poZipFile, string psFileInZip, MemoryStream poMStream, Byte[] pbyteNewBuffer)
                {
                    // Reads the whole extracted entry. MemoryStream.ToArray copies the stream's
                    // full content regardless of its current position.
                    Byte[] loMSBuffer = poMStream.ToArray();
                    moLogger.Debug("WriteHistoryCSV.lbyteMStreamBuffer.Length: " + loMSBuffer.Length.ToString());

                    // Sized for both parts: for example, 120 existing bytes and 45 new bytes give
                    // a 165-byte buffer.
                    Byte[] lbyteMergedBuffer = new byte[loMSBuffer.Length + pbyteNewBuffer.Length];
                    moLogger.Debug("lbyteMergedBuffer.Length: " + lbyteMergedBuffer.Length.ToString());

                    // Old content goes at offset 0 and the new rows at offset 120 in that example.
                    // The CSV therefore grows at the bottom, and the header from the first write
                    // stays on top.
                    loMSBuffer.CopyTo(lbyteMergedBuffer, 0);
                    pbyteNewBuffer.CopyTo(lbyteMergedBuffer, loMSBuffer.Length);

                    // Re-adds the entry under the name the caller deleted, so this call must come
                    // after the extraction and deletion done there. Between those steps, the
                    // history exists only in memory.
                    SharpZip.AddEntryBytes(poZipFile, psFileInZip, lbyteMergedBuffer);

                    moLogger.Debug("AppendCSVEntry2Zip.After: dorvitec.SharpZip.AddEntryBytes");
                }



                # endregion

                /// <summary>
                /// Shared by all the CSV writers; only debug messages are logged through it.
                /// </summary>
                private static readonly Logger moLogger = LogManager.GetCurrentClassLogger();
            }

            /// <summary>
            /// Writes framed blocks into one plain-text history entry, one block per data kind and
            /// call. A block starts with a dashed line and a BeginOfMerge line, followed by the
            /// dataset name, the user, counts from the MergeResult and one line per updated item.
            /// It ends with the skipped and not-found counts and an EndOfMerge line. Unlike the CSV
            /// writers, these methods dereference poMergeResult without a null check.
            /// </summary>
            public class Merge
            {
                # region MergeLog Vars
                /// <summary>
                /// Public, mutable and shared by all six Merge writers. It holds string.Empty until
                /// assigned, and its value at the moment of a call decides which zip entry that
                /// call reads, deletes and rewrites.
                /// </summary>
                public static string HistoryLogNameInZip = string.Empty;
                # endregion

                #region Logging
                public static void WriteValuesLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    string psDatasetName, string psWinLogin)
                {
                    #region Vars
                    // Stays empty when nothing is extracted. If the entry exists but GetEntry
                    // cannot return it, this empty stream goes to the append path and only the new
                    // block is written.
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbBOF = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    # endregion

                    #region EndOfMerge

                    // Prüfen, ob die LOG Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, HistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, HistoryLogNameInZip);
                        // Same guard as in the CSV writers: a null entry skips extraction and
                        // deletion but leaves lbBOF false.
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            lbBOF = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        lbBOF = true;
                    }

                    moLogger.Debug("WriteMergelog: BeginOfMerge - Values");
                    log.AppendLine("-------------------------------");
                    log.AppendLine(string.Format("{0} -> BeginOfMerge - Datenset: Werte", lsTimeStamp));
                    log.AppendLine(string.Format("Name: {0} ", psDatasetName));
                    log.AppendLine(string.Format("Benutzer: {0} ", psWinLogin));
                    // The total adds the actions that found an item to those that did not. For
                    // example, 10 found and 3 not found print 'Anzahl Werte: 13' and then
                    // 'Gefunden: 10'.
                    log.AppendLine(string.Format("Anzahl Werte: {0} ", (poMergeResult.TotalActionCount + poMergeResult.NotFoundActions.Count).ToString()));
                    log.AppendLine(string.Format("Gefunden: {0}", poMergeResult.TotalActionCount.ToString()));
                    // The updated count is printed before the item lines and the skipped count
                    // after them, so the item lines sit between the two parts of the Gefunden
                    // figure.
                    log.AppendLine(string.Format("    - davon aktualisiert: {0}", poMergeResult.UpdatedActions.Count.ToString()));

                    // The guard tests UpdatedActions, but the loop walks UpdatedItems, so one line
                    // is written for each updated item.
                    if (poMergeResult.UpdatedActions.Count > 0)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Common middle part of every line: '[key] ', then the root node's
                            // last segment, the node type from its last dot and the display name,
                            // ending in ' -> '. The modification time is put in front only inside
                            // the type branches.
                            string lsString = ": [" + leItem.Key.ToString() + "] " + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + " -> ";
                            // Default used when no branch assigns a value. An item of another type
                            // also keeps this default, and its line then starts with ': [' and has
                            // no timestamp.
                            string lsValue = "{nicht beantwortet}";
                            if (leItem.GetType() == typeof(StringVariableItem))
                            {
                                StringVariableItem loItem = (StringVariableItem)leItem;
                                // Prefixes the value modification time, so a line reads '<time>:
                                // [key] Chapter.Question: Name -> value'.
                                lsString = loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + lsString;
                                if (loItem.Assignment != null && loItem.Assignment.Value != null)
                                {
                                    // No quote replacement here, because this entry is plain text
                                    // rather than CSV. The value is written exactly as ToString
                                    // returns it.
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                            }
                            else if (leItem.GetType() == typeof(NumericVariableItem))
                            {
                                NumericVariableItem loItem = (NumericVariableItem)leItem;
                                lsString = loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + lsString;
                                if (loItem.Assignment != null && loItem.Assignment.Value != null)
                                {
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                            }
                            else if (leItem.GetType() == typeof(BooleanVariableItem))
                            {
                                BooleanVariableItem loItem = (BooleanVariableItem)leItem;
                                lsString = loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + lsString;
                                if (loItem.Assignment != null && loItem.Assignment.Value != null)
                                {
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                            }
                            else if (leItem.GetType() == typeof(DateTimeVariableItem))
                            {
                                DateTimeVariableItem loItem = (DateTimeVariableItem)leItem;
                                lsString = loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + lsString;
                                if (loItem.Assignment != null && loItem.Assignment.Value != null)
                                {
                                    lsValue = loItem.Assignment.Value.ToString();
                                }
                            }
                            // One line per updated item, with the value last after ' -> '.
                            log.AppendLine(lsString + lsValue);
                        }
                    }

                    // The footer reuses lsTimeStamp, so BeginOfMerge and EndOfMerge show the same
                    // minute even when writing takes longer.
                    log.AppendLine(string.Format("    - davon übersprungen: {0}", poMergeResult.SkippedActions.Count.ToString()));
                    log.AppendLine(string.Format("Nicht vorhanden: {0}", poMergeResult.NotFoundActions.Count.ToString()));
                    log.AppendLine(string.Format("{0} -> EndOfMerge - Datenset: Werte", lsTimeStamp));
                    log.AppendLine("-------------------------------");
                    // Write History String into binary stream
                    Byte[] lbyteValues = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    // A new entry gets just this block. An existing entry gets this block in front
                    // of its old content.
                    if (lbBOF)
                    {
                        SharpZip.AddEntryBytes(poZipFile, HistoryLogNameInZip, lbyteValues);
                    }
                    else
                    {
                        // Prepends instead of appending, so the newest merge block is at the top
                        // of the history entry.
                        AppendHistoryEntry2Zip(poZipFile, HistoryLogNameInZip, loMStream, lbyteValues);
                    }
                    moLogger.Debug("WriteMergelog: EndOfMerge - Values");
                    #endregion
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="psDatasetName"></param>
                /// <param name="psWinLogin"></param>
                public static void WriteNotesLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    string psDatasetName, string psWinLogin)
                {
                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbBOF = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die LOG Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, HistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, HistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            lbBOF = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        lbBOF = true;
                    }

                    moLogger.Debug("WriteMergelog: BeginOfMerge - Notes");
                    log.AppendLine("-------------------------------");
                    log.AppendLine(string.Format("{0} -> BeginOfMerge - Datenset: Notizen", lsTimeStamp));
                    log.AppendLine(string.Format("Name: {0} ", psDatasetName));
                    log.AppendLine(string.Format("Benutzer: {0} ", psWinLogin));
                    log.AppendLine(string.Format("Anzahl Notizen: {0} ", (poMergeResult.TotalActionCount + poMergeResult.NotFoundActions.Count).ToString()));
                    log.AppendLine(string.Format("Gefunden: {0}", poMergeResult.TotalActionCount.ToString()));
                    log.AppendLine(string.Format("    - davon aktualisiert: {0}", poMergeResult.UpdatedActions.Count.ToString()));

                    if (poMergeResult.UpdatedActions.Count > 0)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Note lines are prefixed with the note's own modification time, and
                            // Note.Text is written without a null check, so each updated item
                            // needs a Note.
                            log.AppendLine(leItem.NoteModifyDateTime.ToString("yyyy.MM.dd HH:mm") + ": [" + leItem.Key.ToString() + "] " + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + " -> " + leItem.Note.Text);
                        }
                    }

                    log.AppendLine(string.Format("    - davon übersprungen: {0}", poMergeResult.SkippedActions.Count.ToString()));
                    log.AppendLine(string.Format("Nicht vorhanden: {0}", poMergeResult.NotFoundActions.Count.ToString()));
                    // Here the closing dashed line comes before the EndOfMerge line, unlike in the
                    // values block, so a notes block ends with the EndOfMerge line and no
                    // separator after it.
                    log.AppendLine("-------------------------------");
                    log.AppendLine(string.Format("{0} -> EndOfMerge - Datenset: Notizen", lsTimeStamp));
                    // Write History String into binary stream
                    Byte[] lbyteNotes = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbBOF)
                    {
                        SharpZip.AddEntryBytes(poZipFile, HistoryLogNameInZip, lbyteNotes);
                    }
                    else
                    {
                        AppendHistoryEntry2Zip(poZipFile, HistoryLogNameInZip, loMStream, lbyteNotes);
                    }
                    moLogger.Debug("WriteMergelog: EndOfMerge - Notes");
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="psDatasetName"></param>
                /// <param name="psWinLogin"></param>
                public static void WriteAdaptionNodesLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    string psDatasetName, string psWinLogin)
                {
                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbBOF = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die LOG Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, HistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, HistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            lbBOF = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        lbBOF = true;
                    }

                    moLogger.Debug("WriteMergelog: BeginOfMerge - AdaptionNodes");
                    log.AppendLine("-------------------------------");
                    // The dataset label 'Abschnitte ' carries a trailing space, on both the
                    // BeginOfMerge and EndOfMerge lines.
                    log.AppendLine(string.Format("{0} -> BeginOfMerge - Datenset: Abschnitte ", lsTimeStamp));
                    log.AppendLine(string.Format("Name: {0} ", psDatasetName));
                    log.AppendLine(string.Format("Benutzer: {0} ", psWinLogin));
                    log.AppendLine(string.Format("Anzahl Abschnitte: {0} ", (poMergeResult.TotalActionCount + poMergeResult.NotFoundActions.Count).ToString()));
                    log.AppendLine(string.Format("Gefunden: {0}", poMergeResult.TotalActionCount.ToString()));
                    log.AppendLine(string.Format("    - davon aktualisiert: {0}", poMergeResult.UpdatedActions.Count.ToString()));

                    if (poMergeResult.UpdatedActions.Count > 0)
                    {
                        // lsValue is declared outside the loop and reset for each paragraph
                        // item.
                        string lsValue = String.Empty;
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Only exact AdaptionParagraphItem instances get a line. Other item
                            // types in UpdatedItems are passed over silently.
                            if (leItem.GetType().Equals(typeof(AdaptionParagraphItem)))
                            {
                                AdaptionParagraphItem loItem = (AdaptionParagraphItem)leItem;
                                // For deleted paragraphs the text is not rebuilt, and the line is
                                // written with an empty value.
                                lsValue = string.Empty;
                                if (!loItem.DeletedState)
                                {
                                    bool lbFirstRun = true;
                                    foreach (BaseAdaption loAdaption in loItem.Adaptions)
                                    {
                                        if (loAdaption.GetType().Equals(typeof(PargraphAdaption)))
                                        {
                                            // The separator depends on lbFirstRun rather than on
                                            // the text length, so an empty first paragraph still
                                            // gets a separator. Texts '' and 'B' yield ', B' here
                                            // but 'B' in the CSV variant.
                                            if (!lbFirstRun) { lsValue += ", "; };
                                            lsValue += ((PargraphAdaption)loAdaption).Text;
                                            lbFirstRun = false;
                                        }
                                        else if (loAdaption.GetType().Equals(typeof(TableAdaption)))
                                        {
                                            continue;
                                        };
                                    }
                                }
                                // The line is prefixed with the paragraph's ModifyDate. Paragraph
                                // text is written unchanged, since this entry is not CSV.
                                log.AppendLine(loItem.ModifyDate.ToString("yyyy.MM.dd HH:mm") + ": [" + loItem.Key.ToString() + "] " + Convert.ToString(loItem.DeclarationNode.RootNode).Substring(Convert.ToString(loItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(loItem.GetNodeType()).Substring(Convert.ToString(loItem.GetNodeType()).LastIndexOf(".")) + ": " + loItem.GetDisplayableName() + " -> " + lsValue);
                            };
                        }
                    }

                    log.AppendLine(string.Format("    - davon übersprungen: {0}", poMergeResult.SkippedActions.Count.ToString()));
                    log.AppendLine(string.Format("Nicht vorhanden: {0}", poMergeResult.NotFoundActions.Count.ToString()));
                    log.AppendLine(string.Format("{0} -> EndOfMerge - Datenset: Abschnitte ", lsTimeStamp));
                    log.AppendLine("-------------------------------");
                    // Write History String into binary stream
                    Byte[] lbyteAdaptionNodes = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbBOF)
                    {
                        SharpZip.AddEntryBytes(poZipFile, HistoryLogNameInZip, lbyteAdaptionNodes);
                    }
                    else
                    {
                        AppendHistoryEntry2Zip(poZipFile, HistoryLogNameInZip, loMStream, lbyteAdaptionNodes);
                    }
                    moLogger.Debug("WriteMergelog: EndOfMerge - AdaptionNodes");
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="psDatasetName"></param>
                /// <param name="psWinLogin"></param>
                public static void WriteExternalReferencesLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    string psDatasetName, string psWinLogin)
                {
                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbBOF = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die LOG Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, HistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, HistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            lbBOF = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        lbBOF = true;
                    }

                    moLogger.Debug("WriteMergelog: BeginOfMerge - References");
                    log.AppendLine("-------------------------------");
                    log.AppendLine(string.Format("{0} -> BeginOfMerge - Datenset: Referenzen", lsTimeStamp));
                    log.AppendLine(string.Format("Name: {0} ", psDatasetName));
                    log.AppendLine(string.Format("Benutzer: {0} ", psWinLogin));
                    log.AppendLine(string.Format("Anzahl Referenzen: {0} ", (poMergeResult.TotalActionCount + poMergeResult.NotFoundActions.Count).ToString()));
                    log.AppendLine(string.Format("Gefunden: {0}", poMergeResult.TotalActionCount.ToString()));
                    log.AppendLine(string.Format("    - davon aktualisiert: {0}", poMergeResult.UpdatedActions.Count.ToString()));

                    if (poMergeResult.UpdatedActions.Count > 0)
                    {
                        // Declared outside the item loop and set to true again for each item that
                        // has references.
                        bool lbFirstRun;
                        string lsReferenceHistory = string.Empty;
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Items without ExternalReferences are still logged. Their line shows
                            // an empty reference list.
                            lsReferenceHistory = string.Empty;
                            if (leItem.ExternalReferences != null)
                            {
                                lbFirstRun = true;
                                foreach (AuditData.UserReference loRef in leItem.ExternalReferences.References)
                                {
                                    if (!lbFirstRun)
                                    {
                                        lsReferenceHistory += ", ";
                                    }
                                    // References are joined with ', ', and each one adds its own '
                                    // -> ', so a line reads '... Name -> R1 -> x, R2 -> y'.
                                    lsReferenceHistory += loRef.Name + " -> " + loRef.ReferenceString;
                                    lbFirstRun = false;
                                }
                            }
                            // The prefix is the references' own modification time, not the value
                            // or note time.
                            log.AppendLine(leItem.ExternalReferencesModifyDateTime.ToString("yyyy.MM.dd HH:mm") + ": [" + leItem.Key.ToString() + "] " + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + " -> " + lsReferenceHistory);
                        }
                    }

                    log.AppendLine(string.Format("    - davon übersprungen: {0}", poMergeResult.SkippedActions.Count.ToString()));
                    log.AppendLine(string.Format("Nicht vorhanden: {0}", poMergeResult.NotFoundActions.Count.ToString()));
                    log.AppendLine(string.Format("{0} -> EndOfMerge - Datenset: Referenzen", lsTimeStamp));
                    log.AppendLine("-------------------------------");

                    // Bytestream für weitere zip-Behandlung laden
                    Byte[] lbyteExternalReferences = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbBOF)
                    {
                        SharpZip.AddEntryBytes(poZipFile, HistoryLogNameInZip, lbyteExternalReferences);
                    }
                    else
                    {
                        AppendHistoryEntry2Zip(poZipFile, HistoryLogNameInZip, loMStream, lbyteExternalReferences);
                    }

                    // The closing debug message is logged only when this call created the entry.
                    // When it appended to an existing entry, no EndOfMerge debug line is logged,
                    // but the zip entry is written in both cases.
                    if (lbBOF)
                    {
                        moLogger.Debug("WriteMergelog: EndOfMerge - References");
                    }
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="psDatasetName"></param>
                /// <param name="psWinLogin"></param>
                public static void WritePermissionsLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    string psDatasetName, string psWinLogin)
                {
                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    bool lbBOF = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die LOG Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, HistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, HistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            lbBOF = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        lbBOF = true;
                    }

                    moLogger.Debug("WriteMergelog: BeginOfMerge - Permissions");
                    log.AppendLine("-------------------------------");
                    // Unlike the other blocks, this BeginOfMerge line has no 'Datenset:' label,
                    // and the user line below is labelled WindowsUser.
                    log.AppendLine(string.Format("{0} -> BeginOfMerge - Berechtigungen", lsTimeStamp));
                    log.AppendLine(string.Format("Name: {0} ", psDatasetName));
                    log.AppendLine(string.Format("WindowsUser: {0} ", psWinLogin));
                    // Same total as in the other blocks, found plus not found, shown under the
                    // label 'Verfügbar im Datenset'.
                    log.AppendLine(string.Format("Verfügbar im Datenset: {0} ", (poMergeResult.TotalActionCount + poMergeResult.NotFoundActions.Count).ToString()));
                    log.AppendLine(string.Format("Gefunden: {0}", poMergeResult.TotalActionCount.ToString()));
                    log.AppendLine(string.Format("    - davon aktualisiert: {0}", poMergeResult.UpdatedActions.Count.ToString()));

                    if (poMergeResult.UpdatedActions.Count > 0)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            string sUsers = String.Empty;
                            string sUserGroups = string.Empty;
                            foreach (AuditData.Permissions.BasePermission lePermission in leItem.Permissions)
                            {
                                if (lePermission.LegitimationType.Equals(
                                    AuditData.Permissions.LegitimationTypes.ByUser))
                                {
                                    // As in the CSV permissions writer, the user ID must be a key
                                    // of DictUsers, or the indexer throws.
                                    UsersRecord loUR = ContainerFunctions.DictUsers[lePermission.LegitimatedID];
                                    if (loUR != null)
                                    {
                                        if (string.IsNullOrEmpty(sUsers))
                                        {
                                            sUsers = "Benutzer: " + string.Format("{0};{1}", loUR.Name, loUR.WinLogin);
                                        }
                                        else
                                        {
                                            sUsers += ", " + string.Format("{0};{1}", loUR.Name, loUR.WinLogin);
                                        }
                                    };
                                }
                                else
                                {
                                    // Every non-ByUser permission is looked up here, and its ID
                                    // must be a key of DictUsergroups.
                                    UsergroupsRecord loUGR = ContainerFunctions.DictUsergroups[lePermission.LegitimatedID];
                                    if (loUGR != null)
                                    {
                                        if (String.IsNullOrEmpty(sUserGroups))
                                        {
                                            sUserGroups = "Gruppe(n): " + loUGR.Name;
                                        }
                                        else
                                        {
                                            sUserGroups += ", " + loUGR.Name;
                                        }
                                    }
                                }
                            }
                            // Permission lines have no timestamp prefix. An item without
                            // permissions ends in ' -> ' plus a single space, without the KEINE
                            // BERECHTIGUNG marker used in the CSV file.
                            log.AppendLine("[" + leItem.Key.ToString() + "] " + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + " -> " + sUsers + " " + sUserGroups);
                        }
                    }

                    log.AppendLine(string.Format("    - davon übersprungen: {0}", poMergeResult.SkippedActions.Count.ToString()));
                    log.AppendLine(string.Format("Nicht vorhanden: {0}", poMergeResult.NotFoundActions.Count.ToString()));
                    // This block has a dashed line both before and after the EndOfMerge line.
                    log.AppendLine("-------------------------------");
                    log.AppendLine(string.Format("{0} -> EndOfMerge - Berechtigungen", lsTimeStamp));
                    log.AppendLine("-------------------------------");
                    // Write History String into binary stream
                    Byte[] lbyteAdaptionFlags = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbBOF)
                    {
                        SharpZip.AddEntryBytes(poZipFile, HistoryLogNameInZip, lbyteAdaptionFlags);
                    }
                    else
                    {
                        AppendHistoryEntry2Zip(poZipFile, HistoryLogNameInZip, loMStream, lbyteAdaptionFlags);
                    }
                    moLogger.Debug("WriteMergelog: EndOfMerge - Permissions");
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="psDatasetName"></param>
                /// <param name="psWinLogin"></param>
                public static void WriteAdaptionFlagsLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    string psDatasetName, string psWinLogin)
                {
                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    bool lbBOF = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die LOG Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, HistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, HistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            lbBOF = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        lbBOF = true;
                    }

                    moLogger.Debug("WriteMergelog: BeginOfMerge - AdaptionFlags");
                    log.AppendLine("-------------------------------");
                    log.AppendLine(string.Format("{0} -> BeginOfMerge - Datenset: Ausblendungen", lsTimeStamp));
                    log.AppendLine(string.Format("Name: {0} ", psDatasetName));
                    log.AppendLine(string.Format("Benutzer: {0} ", psWinLogin));
                    log.AppendLine(string.Format("Anzahl Ausblendungen: {0} ", (poMergeResult.TotalActionCount + poMergeResult.NotFoundActions.Count).ToString()));
                    log.AppendLine(string.Format("Gefunden: {0}", poMergeResult.TotalActionCount.ToString()));
                    log.AppendLine(string.Format("    - davon aktualisiert: {0}", poMergeResult.UpdatedActions.Count.ToString()));

                    if (poMergeResult.UpdatedActions.Count > 0)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Shows Ausgeblendet when HideInDocumentFlag is set and Eingeblendet
                            // otherwise. The trailing ToString on an already built string returns
                            // the same text, and the prefix is the flags' own modification time.
                            log.AppendLine(leItem.AdaptionFlagsModifyDateTime.ToString("yyyy.MM.dd HH:mm") + ": [" + leItem.Key.ToString() + "] " + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + " -> " + ((leItem.AdaptionFlags.HideInDocumentFlag) ? "Ausgeblendet" : "Eingeblendet").ToString());
                        }
                    }

                    log.AppendLine(string.Format("    - davon übersprungen: {0}", poMergeResult.SkippedActions.Count.ToString()));
                    log.AppendLine(string.Format("Nicht vorhanden: {0}", poMergeResult.NotFoundActions.Count.ToString()));
                    log.AppendLine(string.Format("{0} -> EndOfMerge - Datenset: Ausblendungen", lsTimeStamp));
                    log.AppendLine("-------------------------------");
                    // Write History String into binary stream
                    Byte[] lbyteAdaptionFlags = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbBOF)
                    {
                        SharpZip.AddEntryBytes(poZipFile, HistoryLogNameInZip, lbyteAdaptionFlags);
                    }
                    else
                    {
                        AppendHistoryEntry2Zip(poZipFile, HistoryLogNameInZip, loMStream, lbyteAdaptionFlags);
                    }
                    moLogger.Debug("WriteMergelog: EndOfMerge - AdaptionFlags");
                }
                /// <param name="poZipFile"></param>
                /// <param name="poMergeResult"></param>
                /// <param name="psDatasetName"></param>
                /// <param name="psWinLogin"></param>
                public static void WritePredictedEffortsLog(ZipFile poZipFile, AuditData.Merge.MergeResult poMergeResult,
                    string psDatasetName, string psWinLogin)
                {
                    #region Vars
                    MemoryStream loMStream = new MemoryStream();
                    ZipEntry loZipEntry = null;
                    // bool to idnetify if history file ist already existing
                    bool lbBOF = false;
                    StringBuilder log = new StringBuilder();
                    string lsTimeStamp = DateTime.Now.ToString("yyyy.MM.dd HH:mm");
                    #endregion

                    // Prüfen, ob die LOG Eintragung in der Datei enthalten ist
                    if (SharpZip.EntryExists(poZipFile, HistoryLogNameInZip))
                    {
                        // Zipeintrag laden
                        loZipEntry = SharpZip.GetEntry(poZipFile, HistoryLogNameInZip);
                        if (loZipEntry != null)
                        {
                            //Speicher für die weitere Verarbeitung laden
                            loMStream = SharpZip.ExtractEntryMemoryStream(poZipFile, loZipEntry);
                            // bestehende Zipeinträge löschen
                            SharpZip.DeleteEntry(poZipFile, loZipEntry);
                            // Prüfung ergab: Daten sind in der Zipdatei vorhanden
                            lbBOF = false;
                        };
                    }
                    else
                    {
                        // Prüfung ergab: Keine Daten sind in der Zipdatei vorhanden
                        lbBOF = true;
                    }

                    moLogger.Debug("WriteMergelog: BeginOfMerge - PredictedEfforts");
                    log.AppendLine("-------------------------------");
                    log.AppendLine(string.Format("{0} -> BeginOfMerge - Datenset: Aufwände", lsTimeStamp));
                    log.AppendLine(string.Format("Name: {0} ", psDatasetName));
                    log.AppendLine(string.Format("Benutzer: {0} ", psWinLogin));
                    log.AppendLine(string.Format("Anzahl Aufwände: {0} ", (poMergeResult.TotalActionCount + poMergeResult.NotFoundActions.Count).ToString()));
                    log.AppendLine(string.Format("Gefunden: {0}", poMergeResult.TotalActionCount.ToString()));
                    log.AppendLine(string.Format("    - davon aktualisiert: {0}", poMergeResult.UpdatedActions.Count.ToString()));

                    if (poMergeResult.UpdatedActions.Count > 0)
                    {
                        foreach (AuditData.DatastoreItems.BaseItem leItem in poMergeResult.UpdatedItems)
                        {
                            // Built without a timestamp. Only the four variable types below add
                            // the time in front and the rounded effort at the end, so any other
                            // item type leaves a line ending in ' -> '.
                            string lsLine = ": [" + leItem.Key.ToString() + "] " + Convert.ToString(leItem.DeclarationNode.RootNode).Substring(Convert.ToString(leItem.DeclarationNode.RootNode).LastIndexOf(".") + 1) + Convert.ToString(leItem.GetNodeType()).Substring(Convert.ToString(leItem.GetNodeType()).LastIndexOf(".")) + ": " + leItem.GetDisplayableName() + " -> ";
                            if (leItem.GetType() == typeof(StringVariableItem))
                            {
                                StringVariableItem loItem = (StringVariableItem)leItem;
                                // Rounds to two decimals, so 3.456 becomes 3.46, with the current
                                // culture's decimal separator. The prefix is the value
                                // modification time.
                                lsLine = loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + lsLine + Math.Round(loItem.PredictedEffortHours, 2).ToString();
                            }
                            else if (leItem.GetType() == typeof(NumericVariableItem))
                            {
                                NumericVariableItem loItem = (NumericVariableItem)leItem;
                                lsLine = loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + lsLine + Math.Round(loItem.PredictedEffortHours, 2).ToString();
                            }
                            else if (leItem.GetType() == typeof(BooleanVariableItem))
                            {
                                BooleanVariableItem loItem = (BooleanVariableItem)leItem;
                                lsLine = loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + lsLine + Math.Round(loItem.PredictedEffortHours, 2).ToString();
                            }
                            else if (leItem.GetType() == typeof(DateTimeVariableItem))
                            {
                                DateTimeVariableItem loItem = (DateTimeVariableItem)leItem;
                                lsLine = loItem.ValueModifyDateTime.ToString("yyyy.MM.dd HH:mm") + lsLine + Math.Round(loItem.PredictedEffortHours, 2).ToString();
                            }
                            log.AppendLine(lsLine);
                        }
                    }

                    log.AppendLine(string.Format("    - davon übersprungen: {0}", poMergeResult.SkippedActions.Count.ToString()));
                    log.AppendLine(string.Format("Nicht vorhanden: {0}", poMergeResult.NotFoundActions.Count.ToString()));
                    log.AppendLine(string.Format("{0} -> EndOfMerge - Datenset: Aufwände", lsTimeStamp));
                    log.AppendLine("-------------------------------");
                    // Write History String into binary stream
                    Byte[] lbyteNotes = Encoding.GetEncoding(1252).GetBytes(log.ToString());

                    if (lbBOF)
                    {
                        SharpZip.AddEntryBytes(poZipFile, HistoryLogNameInZip, lbyteNotes);
                    }
                    else
                    {
                        AppendHistoryEntry2Zip(poZipFile, HistoryLogNameInZip, loMStream, lbyteNotes);
                    }
                    moLogger.Debug("WriteMergelog: EndOfMerge - PredictedEfforts");
                }

                /// <param name="poZipFile"></param>
                /// <param name="psFileInZip"></param>
                /// <param name="poMStream"></param>
                /// <param name="pbyteNewBuffer"></param>
                private static void AppendHistoryEntry2Zip(ZipFile poZipFile, string psFileInZip, MemoryStream poMStream, Byte[] pbyteNewBuffer)
                {
                    // The whole old entry content as bytes, independent of the stream position.
                    Byte[] lbyteMSBuffer = poMStream.ToArray();
                    moLogger.Debug("AppendHistoryEntry2Zip.loMSBuffer.Length: {0}", lbyteMSBuffer.Length.ToString());

                    Byte[] lbyteMergedBuffer = new byte[lbyteMSBuffer.Length + pbyteNewBuffer.Length];
                    moLogger.Debug("AppendHistoryEntry2Zip.lbyteMergedBuffer.Length: {0}", lbyteMergedBuffer.Length.ToString());

                    // The new block goes at offset 0 and the old content after it. For example, a
                    // 300-byte block and 1000 old bytes give a 1300-byte buffer with the old text
                    // starting at offset 300. This order is the reverse of the CSV helper.
                    pbyteNewBuffer.CopyTo(lbyteMergedBuffer, 0);
                    lbyteMSBuffer.CopyTo(lbyteMergedBuffer, pbyteNewBuffer.Length);
                    // Re-adds the entry the caller deleted, under the same name, with the newest
                    // block first.
                    SharpZip.AddEntryBytes(poZipFile, psFileInZip, lbyteMergedBuffer);

                    moLogger.Debug("AppendHistoryEntry2Zip.After: dorvitec.SharpZip.AddEntryBytes");
                }


                # endregion

                /// <summary>
                /// Logger for the Merge writers. Each nested class gets its own logger named after
                /// that class.
                /// </summary>
                private static readonly Logger moLogger = LogManager.GetCurrentClassLogger();
            }
        }

        /// <summary>
        /// Computes per-user and per-group permission counters for an assessment from a permissions
        /// series. PermissionCounters walks every permission once and fills several counting
        /// dictionaries. It turns group totals into new AssessmentUsergroupRecord objects and
        /// writes user totals into the assessment user records. The private helpers do the counting
        /// and filter group members down to assessment users.
        /// </summary>
        public class Calculations
        {
            /// <summary>
            /// Maps a usergroup ID to the IDs of its users. It is read when filtering group members
            /// and when counting a user's groups. ContainsKey on a null dictionary throws, so it
            /// must be assigned before any group permission or group record is processed.
            /// </summary>
            public static Dictionary<Guid, List<Guid>> DictUsergroupUsers;

            /// <param name="poAssessmentContainer"></param>
            /// <param name="poPermissionSeries"></param>
            public static void PermissionCounters(AuditHandler.Container poAssessmentContainer,
                AuditData.Merge.Series.PermissionsSeries poPermissionSeries,
                auditDAO.Records.AssessmentsRecord poAR, Engine poAMEngine,
                List<auditDAO.Records.AssessmentUserRecord> poAURL)
            {
                // Usergroup => List<WinLogins> Dictionary
                Dictionary<Guid, List<Guid>> loDictGroupUsers = new Dictionary<Guid, List<Guid>>();
                // User => zugewiesene Variablen
                Dictionary<Guid, int> loUserCountVariablePermissions = new Dictionary<Guid, int>();
                // User => zugewiesene Überrschreibbare Variablen
                Dictionary<Guid, int> loUserCountEditablePermissions = new Dictionary<Guid, int>();
                // Usergroup => zugewiesene Variablen
                Dictionary<Guid, int> loGroupCountVariablePermissions = new Dictionary<Guid, int>();
                // User => zugewiesene Permissions über Gruppen
                Dictionary<Guid, int> loUserCountGroupVariables = new Dictionary<Guid, int>();
                // Bereits gezählte Variablen - kann nur eimal => für Gruppen! 
                // (wird eine Gruppe mehrfach zugewiesen, darf nur eine Variable 
                // nicht doppelt gezählt werden)
                List<Guid> loCountedVariableList = new List<Guid>();

                // alle am Assessment zugewiesenen User
                if (poAURL == null)
                {
                    // When no assessment user list is passed, it is read through the engine for
                    // poAR.ID. The same list object is later updated in place and stored in the
                    // container.
                    poAURL = poAMEngine.DAOReadAssessmentUsers(poAR.ID);
                }
                // Each action's Item is one item whose permissions are counted. The counted-user
                // list is cleared for each item, so TotalVars counts a user at most once per item,
                // even when the user is reached through several groups and a direct permission.
                foreach (AuditData.Merge.Actions.BaseAction leAction in poPermissionSeries.Actions)
                {
                    // Liste jeweils löschen (hälft performancebedingt kosten)
                    loCountedVariableList.Clear();
                    foreach (AuditData.Permissions.BasePermission lePermission in leAction.Item.Permissions)
                    {
                        // Permissions with an empty Guid are skipped entirely. Legitimation types
                        // other than ByUsergroup and ByUser fall through both regions and are not
                        // counted.
                        if (!lePermission.LegitimatedID.Equals(Guid.Empty))
                        {
                            #region Gruppenberechtigung (mit mehrfach User-Prüfung)
                            // Group permission: raises the group's own counter, then counts every
                            // assessment member of the group for this item.
                            if (lePermission.LegitimationType.Equals(AuditData.Permissions.LegitimationTypes.ByUsergroup))
                            {
                                if (!loGroupCountVariablePermissions.ContainsKey(lePermission.LegitimatedID))
                                {
                                    loGroupCountVariablePermissions.Add(lePermission.LegitimatedID, 1);
                                }
                                else
                                {
                                    loGroupCountVariablePermissions[lePermission.LegitimatedID] += 1;
                                }
                                // Wenn die Gruppe bereits die Userdaten in den Dict gesetzt hat
                                if (loDictGroupUsers.ContainsKey(lePermission.LegitimatedID))
                                {
                                    // Member list cached by an earlier permission of the same
                                    // group, already filtered to assessment users.
                                    List<Guid> lstUser = loDictGroupUsers[lePermission.LegitimatedID];
                                    
                                    foreach (Guid g in lstUser)
                                    {

                                        // CountUserVariable adds at most one per user per item.
                                        // CountUserGroupVariable adds one for every group
                                        // permission covering the user, so a user in two groups on
                                        // one item gets 1 in TotalVars but 2 in the group count.
                                        CountUserVariable(loCountedVariableList, loUserCountVariablePermissions, g);
                                        CountUserGroupVariable(loUserCountGroupVariables, g);

                                    }
                                }
                                else
                                {
                                    // First use of this group: its members are filtered to
                                    // assessment users and cached. A null result (unknown or empty
                                    // group, or no user list) is not cached, so the lookup repeats
                                    // on the group's next permission. The group counter above has
                                    // already been raised either way.
                                    List<Guid> loUsergroupUserGuids = SelectAssessmentUsergroupUserIds(lePermission.LegitimatedID, poAURL);
                                    if (loUsergroupUserGuids != null)
                                    {
                                        loDictGroupUsers.Add(lePermission.LegitimatedID, loUsergroupUserGuids);
                                        
                                        foreach (Guid g in loUsergroupUserGuids)
                                        {
                                            CountUserVariable(loCountedVariableList, loUserCountVariablePermissions, g);
                                            CountUserGroupVariable(loUserCountGroupVariables, g);
                                        }
                                    };
                                };
                                // Skips the user branch, so exactly one branch handles each group
                                // permission.
                                continue;
                            }
                            #endregion

                            #region Benutzerberechtigung
                            // Direct user permission: counted in the editable counter once per
                            // permission, without deduplication, and in TotalVars at most once per
                            // item.
                            if (lePermission.LegitimationType.Equals(AuditData.Permissions.LegitimationTypes.ByUser))
                            {
                                if (!loUserCountEditablePermissions.ContainsKey(lePermission.LegitimatedID))
                                {
                                    loUserCountEditablePermissions.Add(lePermission.LegitimatedID, 1);
                                }
                                else
                                {
                                    loUserCountEditablePermissions[lePermission.LegitimatedID] += 1;
                                };
                                // Worked case: an item with group G (assessment members U1, U2)
                                // and user U1. This gives G 1, TotalVars U1 1 and U2 1, group vars
                                // U1 1 and U2 1, and direct count U1 1. The direct U1 permission
                                // does not raise TotalVars, because U1 is already in the counted
                                // list.
                                CountUserVariable(loCountedVariableList, loUserCountVariablePermissions, lePermission.LegitimatedID);
                            };

                            #endregion
                        }
                    }
                }

                #region Gruppencounter
                // Builds one relation record per group that had at least one permission and still
                // exists according to DAOReadUsergroup. Groups that read as null are dropped.
                List<auditDAO.Records.AssessmentUsergroupRecord> loAssessmentUsergroupRecords =
                    new List<auditDAO.Records.AssessmentUsergroupRecord>();
                foreach (KeyValuePair<Guid, int> loPair in loGroupCountVariablePermissions)
                {
                    if (poAMEngine.DAOReadUsergroup(loPair.Key) != null)
                    {
                        // Each record gets a fresh ID. VariablesAssigned is the group's raw
                        // permission count, so a group listed twice on one item adds 2.
                        loAssessmentUsergroupRecords.Add(new auditDAO.Records.AssessmentUsergroupRecord()
                        {
                            ID = Guid.NewGuid(),
                            idAssessment = poAR.ID,
                            idUsergroup = loPair.Key,
                            VariablesAssigned = loPair.Value
                        });
                    };
                };
                #endregion


                # region User Counter
                // Updates every assessment user record in place. Users who had no permissions get
                // all counters set to zero.
                foreach (auditDAO.Records.AssessmentUserRecord leRecord in poAURL)
                {
                    // The argument is evaluated before Debug is called, so every idUser must be a
                    // key of DictUsers even when debug logging is off.
                    moLogger.Debug("PermissionsCounters: WinLogin: '{0}'", ContainerFunctions.DictUsers[leRecord.idUser].WinLogin);

                    // TotalVarsUserAssigned is the number of items that reach the user directly or
                    // through a group, counted at most once per item.
                    leRecord.TotalVarsUserAssigned = 0;
                    if (loUserCountVariablePermissions.ContainsKey(leRecord.idUser))
                    {
                        leRecord.TotalVarsUserAssigned = loUserCountVariablePermissions[leRecord.idUser];
                    }
                    moLogger.Debug("PermissionsCounters: TotalVarsUserAssigned: '{0}'", leRecord.TotalVarsUserAssigned);

                    // VarsUsergroupsAssigned is the number of group permissions that covered the
                    // user.
                    leRecord.VarsUsergroupsAssigned = 0;
                    if (loUserCountGroupVariables.ContainsKey(leRecord.idUser))
                    {
                        leRecord.VarsUsergroupsAssigned = loUserCountGroupVariables[leRecord.idUser];
                    }
                    moLogger.Debug("PermissionsCounters: VarsUsergroupsAssigned: '{0}'", leRecord.VarsUsergroupsAssigned);

                    // VarsUserAssigned is the number of direct user permissions.
                    leRecord.VarsUserAssigned = 0;
                    if (loUserCountEditablePermissions.ContainsKey(leRecord.idUser))
                    {
                        leRecord.VarsUserAssigned = loUserCountEditablePermissions[leRecord.idUser];
                    }
                    moLogger.Debug("PermissionsCounters: VarsUserAssigned: '{0}'", leRecord.VarsUserAssigned);

                    // Counts how many of the created group records list this user in
                    // DictUsergroupUsers. Membership comes from the full group list, not the
                    // assessment-filtered cache, but only groups that passed DAOReadUsergroup are
                    // considered.
                    int liUserGroupCount = 0;
                    foreach (auditDAO.Records.AssessmentUsergroupRecord loAUG in loAssessmentUsergroupRecords)
                    {
                        // A group without an entry in DictUsergroupUsers has no members to count.
                        if (DictUsergroupUsers.ContainsKey(loAUG.idUsergroup) && DictUsergroupUsers[loAUG.idUsergroup].Contains(leRecord.idUser))
                        {
                            liUserGroupCount++;
                        }
                    }
                    leRecord.UserGroupsAssigned = liUserGroupCount;
                    moLogger.Debug("PermissionsCounters: UserGroupsAssigned: '{0}'", leRecord.UserGroupsAssigned);
                }
                #endregion

                #region als Ergebnis in poContainer übergeben
                // Results reach the caller only through the container: the updated user list and
                // the new group records replace whatever the container held before.
                poAssessmentContainer.AssessmentUserRelationRecords = poAURL;
                poAssessmentContainer.AssessmentUsergroupRelationRecords =
                    loAssessmentUsergroupRecords;
                #endregion
            }

            /// <summary>
            /// poUserGuids is the per-item counted list from PermissionCounters. A user already in
            /// it is ignored; otherwise the user is added and their counter is raised by one,
            /// starting at 1 for a new key.
            /// </summary>
            private static void CountUserVariable(List<Guid> poUserGuids, Dictionary<Guid, int> poUserVarCount, Guid poUserId)
            {
                // nur wenn der User nicht brereits in loCountedVariableList vorhanden ist
                if (!poUserGuids.Contains(poUserId))
                {
                    poUserGuids.Add(poUserId);
                    // User => zugewiesene Variablen
                    if (poUserVarCount.ContainsKey(poUserId))
                    {
                        poUserVarCount[poUserId] += 1;
                    }
                    else
                    {
                        poUserVarCount.Add(poUserId, 1);
                    };
                };
            }
            /// <param name="poGroupVarCount"></param>
            /// <param name="poUserId"></param>
            private static void CountUserGroupVariable(Dictionary<Guid, int> poGroupVarCount, Guid poUserId)
            {
                // Raises the user's group counter by one on every call, with no per-item check.
                if (poGroupVarCount.ContainsKey(poUserId))
                {
                    poGroupVarCount[poUserId] += 1;
                }
                else
                {
                    poGroupVarCount.Add(poUserId, 1);
                };
            }

            /// <param name="poUserGroupID"></param>
            /// <param name="poAURL"></param>
            /// <returns>List<Guid> die Lista aller User in der Usergruppe</returns>
            private static List<Guid> SelectAssessmentUsergroupUserIds(Guid poUserGroupID, List<auditDAO.Records.AssessmentUserRecord> poAURL)
            {
                // Stays null unless the group has members. A null result therefore means an
                // unknown group, an empty group or no user list, while an empty list means the
                // group has members but none is assigned to the assessment.
                List<Guid> loAssessmentUsergroupUserGuid = null;
                if (poAURL == null)
                {
                    return null;
                }

                // Wir rechnen hier nur, wenn er in der Gruppe diesem Assessment zugewiesen ist
                if (DictUsergroupUsers.ContainsKey(poUserGroupID) && DictUsergroupUsers[poUserGroupID].Count > 0)
                {
                    // Keeps the members that have a matching idUser in poAURL, in
                    // DictUsergroupUsers order. For example, members U1, U2, U3 and assessment
                    // users U1, U3, U4 give U1, U3.
                    List<Guid> lstUser = new List<Guid>();
                    foreach (Guid id in DictUsergroupUsers[poUserGroupID])
                    {
                        bool lblAssigned = false;
                        // A linear scan of the assessment users for each member, so the cost grows
                        // with the number of members times the number of assessment users.
                        foreach (auditDAO.Records.AssessmentUserRecord loRecord in poAURL)
                        {
                            if (loRecord.idUser == id)
                            {
                                lblAssigned = true;
                                break;
                            }
                        }
                        if (lblAssigned)
                        {
                            lstUser.Add(id);
                        };
                    }
                    loAssessmentUsergroupUserGuid = lstUser;
                }
                return loAssessmentUsergroupUserGuid;
            }

            /// <summary>
            /// Logger for the permission counters; the user loop writes one debug message per
            /// counter and user.
            /// </summary>
            private static readonly Logger moLogger = LogManager.GetCurrentClassLogger();
        }
    }
}
