/*
 * Produces the Excel variant of the OOXML extractor: it reports xlsx, uses the shared-strings part
 * as plain text, and adds a record of hidden content to the base metadata. The hidden-content scan
 * works in stages. It first finds in styles.xml the cell format that uses the ";;;" number format.
 * It then reads workbook.xml for hidden views and sheets, resolves each sheet to its part, and
 * scans that part for hidden columns, rows and cells styled with that format. Results are keyed by
 * ExcelLocation, so each kind of hidden content is reported at most once.
 */
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;

using SharpCompress.Archives;
using SharpCompress.Common;

using ElveNix.IO;
using System;

namespace ElveNix.Extraction.Extractors.OOXML
{
    public class XLSXExtractor : OOXMLExtractor
    {
        public const string EXCEL_WORKBOOK_XML = "xl/workbook.xml";
        public const string EXCEL_STYLES_XML = "xl/styles.xml";
        public const string EXCEL_SHAREDSTRINGS_XML = "xl/sharedStrings.xml";
        public const string EXCEL_WORKSHEET_FOLDER = "xl/worksheets/";
        public const string EXCEL_HIDDEN_METADATA_NAME = "xlsx_hidden";

        public XLSXExtractor(SyncData syncData) : base(syncData)
        {

        }

        public override void SetIdentifiedType(IScannedDataBuilder responseBuilder)
        {
            responseBuilder.SetIdentifiedType(FileNameExtension.Xlsx);
        }

        /// <summary>
        /// Only shared strings become plain text; numbers and inline strings held in the sheets are
        /// not included, and with no sharedStrings part no plain text is set.
        /// </summary>
        public override void ExtractPlainText(IScannedDataBuilder responseBuilder)
        {
            var sharedStringsEntry = entries.FirstOrDefault(e => e.Key == EXCEL_SHAREDSTRINGS_XML);
            if (sharedStringsEntry != null)
            {
                XElement sharedStringsRootElement = GetXElement(sharedStringsEntry);
                string sharedStrings = ExtractStringFromXElement(sharedStringsRootElement);
                responseBuilder.SetPlainText(sharedStrings);
            }
        }

        /// <summary>
        /// Adds the hidden-content record after the three base property sets, even when no hidden
        /// content was found and the list is empty.
        /// </summary>
        public override void ExtractMetaData(IScannedDataBuilder responseBuilder, Extractor extractor)
        {
            base.ExtractMetaData(responseBuilder, extractor);

            // Hidden cell  Metadata
            List<ExcelObject> excelObjects = ExtractHiddenFields(responseBuilder).ToList();

            // Add to response
            responseBuilder.AddExtractedData(new MetaDataHiddenExcel
            {
                Type = MetaDataBaseType.xlsx_hidden,
                ExtractorId = extractor.Id,
                ExcelObjects = excelObjects,
            });
        }

        /// <summary>
        /// Returns one ExcelObject per kind of hidden content found: workbook, worksheet, column,
        /// row or cell. Failures while reading styles or the workbook are logged and whatever was
        /// collected so far is returned.
        /// </summary>
        private IEnumerable<ExcelObject> ExtractHiddenFields(IScannedDataBuilder responseBuilder)
        {
            Dictionary<ExcelLocation, ExcelObject> excelLocations = new Dictionary<ExcelLocation, ExcelObject>();
            // Index into cellXfs of the hidden-value format. It stays -1 when no such format
            // exists or reading the styles fails.
            int hiddenCellFormatIndex = -1;

            IArchiveEntry stylesEntry = entries.FirstOrDefault(e => e.Key == EXCEL_STYLES_XML);
            if (stylesEntry != null)
            {
                try
                {
                    XElement stylesRootElement = GetXElement(stylesEntry);
                    XNamespace nameSpace = stylesRootElement.GetDefaultNamespace();
                    XElement numFmts = stylesRootElement.Element(nameSpace + "numFmts");
                    if (numFmts != null)
                    {
                        // Try to find the number format to identify hidden cells
                        XElement format = numFmts.Elements().SingleOrDefault(x => x.Attribute("formatCode").Value == ";;;");
                        if (format != null)
                        {
                            string formatId = format.Attribute("numFmtId").Value;

                            // Now, find the index of this number format in the cellXfs
                            XElement cellXfs = stylesRootElement.Element(nameSpace + "cellXfs");
                            if (cellXfs != null)
                            {
                                // A cell's s attribute is an index into cellXfs, so this position
                                // is what hidden cells carry. For example, if the fourth xf uses
                                // the ";;;" format's id, the index is 3 and cells with s="3" count
                                // as hidden.
                                hiddenCellFormatIndex = cellXfs.Elements().ToList().FindIndex(x => x.Attribute("numFmtId").Value == formatId);
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    logger.Log(NLog.LogLevel.Error, e);
                }
            }

            IArchiveEntry workbookEntry = entries.FirstOrDefault(e => e.Key == EXCEL_WORKBOOK_XML);
            if (workbookEntry != null)
            {
                try
                {
                    XElement workbookRootElement = GetXElement(workbookEntry);
                    XNamespace nameSpace = workbookRootElement.GetDefaultNamespace();
                    // Workbook <bookViews workbookView>
                    XElement buildkViews = workbookRootElement.Element(nameSpace + "bookViews");
                    if (buildkViews != null)
                    {
                        IEnumerable<XElement> bookViews = buildkViews.Elements();
                        bool markedHidden = false;
                        foreach (XElement bookElem in bookViews)
                        {
                            // The flag stops a second hidden view from adding the workbook key
                            // again, which Dictionary.Add would reject.
                            if (!markedHidden && bookElem.Attribute("visibility") != null && bookElem.Attribute("visibility").Value == "hidden")
                            {
                                // Is the workbook itself hidden?
                                markedHidden = true;
                                excelLocations.Add(ExcelLocation.workbook, new ExcelObject()
                                {
                                    Location = ExcelLocation.workbook
                                });
                            }
                        }
                    }

                    // Workbook <sheets/> / <sheet>
                    XElement sheets = workbookRootElement.Element(nameSpace + "sheets");
                    if (sheets != null)
                    {
                        IEnumerable<XElement> sheetElements = sheets.Elements();
                        bool hiddenSheet = false;
                        foreach (XElement sheet in sheetElements)
                        {
                            // Is the worksheet hidden?
                            if (!hiddenSheet && sheet.Attribute("state") != null && sheet.Attribute("state").Value == "hidden")
                            {
                                hiddenSheet = true;
                            }

                            // Get workbook object for sheet
                            string sheetKey = GetSheetKey(sheet);
                            // The key comes from the relationship lookup or the sheetN.xml
                            // fallback; a sheet with no matching part is skipped.
                            var sheetEntry = entries.FirstOrDefault(e => e.Key == sheetKey);
                            if (sheetEntry != null)
                            {
                                // A failure in one sheet part is swallowed so the remaining sheets
                                // are still scanned.
                                try
                                {
                                    XElement sheetRootElement = GetXElement(sheetEntry);
                                    var sheetHiddenFields = ExtractHiddenFieldsFromSheet(responseBuilder, sheetRootElement, hiddenCellFormatIndex);
                                    foreach (var key in sheetHiddenFields.Keys)
                                    {
                                        // The first sheet to report a kind of hidden content keeps
                                        // its entry; later sheets add only kinds not yet seen.
                                        if (!excelLocations.ContainsKey(key))
                                        {
                                            excelLocations.Add(key, sheetHiddenFields[key]);
                                        }
                                    }
                                }
                                catch
                                {
                                    // Continue on
                                }
                            }
                        }
                        // A hidden sheet is reported once after the loop, however many sheets are
                        // hidden.
                        if (hiddenSheet && !excelLocations.ContainsKey(ExcelLocation.worksheet))
                        {
                            excelLocations.Add(ExcelLocation.worksheet, new ExcelObject()
                            {
                                Location = ExcelLocation.worksheet
                            });
                        }
                    }
                }
                catch (Exception e)
                {
                    logger.Log(NLog.LogLevel.Error, e);
                }
            }

            return excelLocations.Values;
        }

        /// <summary>
        /// Scans one worksheet root for columns and rows with hidden="1" and for cells whose style
        /// index equals hiddenCellFormatIndex. It returns at most one entry per kind, and logs a
        /// failure and returns what it had.
        /// </summary>
        private Dictionary<ExcelLocation, ExcelObject> ExtractHiddenFieldsFromSheet(IScannedDataBuilder responseBuilder, XElement sheet, int hiddenCellFormatIndex)
        {
            Dictionary<ExcelLocation, ExcelObject> excelLocations = new Dictionary<ExcelLocation, ExcelObject>();
            try
            {
                XNamespace nameSpace = sheet.GetDefaultNamespace();
                // Worksheet <cols> / <col hidden/>
                XElement cols = sheet.Element(nameSpace + "cols");
                if (cols != null)
                {
                    IEnumerable<XElement> columns = cols.Elements();
                    bool markedHidden = false;
                    foreach (XElement column in columns)
                    {
                        // Is one of the columns hidden?
                        if (!markedHidden && column.Attribute("hidden") != null && column.Attribute("hidden").Value == "1")
                        {
                            markedHidden = true;
                        }
                    }
                    // If marked hidden, add to excellocations
                    if ((markedHidden) && !excelLocations.ContainsKey(ExcelLocation.column))
                    {
                        excelLocations.Add(ExcelLocation.column, new ExcelObject()
                        {
                            Location = ExcelLocation.column
                        });
                    }
                }

                // Worksheet <sheetData> / <row hidden="">
                XElement sheetData = sheet.Element(nameSpace + "sheetData");
                if (sheetData != null)
                {
                    IEnumerable<XElement> rows = sheetData.Elements();
                    bool markedHiddenRow = false;
                    bool markedHiddenCell = false;
                    foreach (XElement row in rows)
                    {
                        // If row is hidden, add the type of hidden cell data
                        if (!markedHiddenRow && row.Attribute("hidden") != null && row.Attribute("hidden").Value == "1")
                        {
                            markedHiddenRow = true;
                        }

                        // cells
                        foreach (XElement cell in row.Elements())
                        {
                            // If any cells contain hidden font format, then mark that value
                            if (!markedHiddenCell && cell.Attribute("s") != null && cell.Attribute("s").Value == hiddenCellFormatIndex.ToString())
                            {
                                markedHiddenCell = true;
                            }
                        }
                    }
                    if (markedHiddenRow && !excelLocations.ContainsKey(ExcelLocation.row))
                    {
                        excelLocations.Add(ExcelLocation.row, new ExcelObject()
                        {
                            Location = ExcelLocation.row
                        });
                    }
                    if (markedHiddenCell && !excelLocations.ContainsKey(ExcelLocation.cell))
                    {
                        excelLocations.Add(ExcelLocation.cell, new ExcelObject()
                        {
                            Location = ExcelLocation.cell
                        });
                    }
                }
            }
            catch (Exception e)
            {
                logger.Log(NLog.LogLevel.Error, e);
            }

            return excelLocations;
        }

        /// <summary>
        /// Resolves a sheet element to its archive key through its relationship id in
        /// xl/_rels/workbook.xml.rels, which is re-read for each sheet. A Target of
        /// "/xl/worksheets/sheet2.xml" becomes "xl/worksheets/sheet2.xml", and
        /// "worksheets/sheet2.xml" is taken relative to xl/ and gives the same key.
        /// </summary>
        private string GetSheetKey(XElement sheet)
        {
            // Matches by local name, so the id attribute is found whatever namespace prefix it
            // uses.
            XAttribute relId = sheet.Attributes().FirstOrDefault(a => a.Name.LocalName == "id");
            IArchiveEntry relsEntry = entries.FirstOrDefault(e => e.Key == "xl/_rels/workbook.xml.rels");
            if (relId != null && relsEntry != null)
            {
                XElement rels = GetXElement(relsEntry);
                XElement rel = rels.Elements().FirstOrDefault(r => (string)r.Attribute("Id") == relId.Value);
                string target = rel != null ? (string)rel.Attribute("Target") : null;
                if (target != null)
                {
                    return target.StartsWith("/") ? target.Substring(1) : "xl/" + target;
                }
            }
            // Fallback when the relationship cannot be resolved: sheetId 3 gives
            // "xl/worksheets/sheet3.xml". A missing sheetId attribute throws here, outside the
            // per-sheet catch, so the workbook-level catch logs it and ends the sheet scan.
            return EXCEL_WORKSHEET_FOLDER + "sheet" + sheet.Attribute("sheetId").Value + ".xml";
        }

        /// <summary>
        /// Shared by all instances and used by the catch blocks above to log parsing failures.
        /// </summary>
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
    }
}
