/*
 * Streams metadata rows into a .xlsx workbook through a forward-only OpenXmlWriter, one worksheet
 * part at a time, so no sheet is held in memory. OnBeforeSave adds a worksheet part and its Sheet
 * entry, adds a stylesheet from CreateStylesheet if none exists, and leaves the writer open inside
 * SheetData. WriteColumns and WriteMetadata then emit Row elements numbered from the shared
 * currentRow counter, and FinalizeDocument closes the writer. When currentRow passes the per-sheet
 * row limit, WriteIntoAnotherSheet ends the current part, starts a new sheet and repeats the
 * cached header row there. Most write steps log and swallow their own exceptions, so one bad cell
 * or row does not stop the export.
 */
namespace XlsxMetadataExport
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using System.Xml;

    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;

    using Pelvera.SharePoint.Core.Extensions;

    /// <summary>
    /// Holds one open OpenXmlWriter at a time, and every cell-writing method goes through it.
    /// Nothing can be written before OnBeforeSave has created the writer, and nothing can be
    /// written after FinalizeDocument has closed it.
    /// </summary>
    internal class XlsxMetadataFileWriter : Core.FileWriter.MetadataFileWriter
    {
        /// <summary>
        /// Workbook wrapper supplied by the caller. Worksheet and styles parts are added to its
        /// MainWorkbookPart, and its NextSheetId is advanced here for each sheet this writer adds.
        /// </summary>
        internal readonly Core.FileWriter.XlsxFile Output;

        /// <summary>
        /// Stores the column headers. This is required for adding  new worksheet in xlsx if row count exceeds 1048576
        /// </summary>
        private List<string> columnHeaderCache;

        /// <summary>
        /// Writer for the current worksheet part. Between calls it stays inside an open SheetData
        /// element, so each Row written lands in that sheet. WriteIntoAnotherSheet replaces it with
        /// a writer on a new part.
        /// </summary>
        private OpenXmlWriter xlsxWriter;

        /// <summary>
        /// One-based index that the next Row element will get, matching SpreadsheetML row
        /// numbering. Each written row increments it, so after row 5 is written it holds 6. The
        /// overflow test is based on it.
        /// </summary>
        private uint currentRow = 1;

        /// <summary>
        /// Counts sheets started by this writer and supplies the suffix of overflow sheet names. It
        /// starts at 1 and is incremented before use, so the first overflow sheet gets suffix 2 and
        /// the next gets 3.
        /// </summary>
        private uint xlsCountIterator = 1;

        /// <summary>
        /// Maximum number of rows in one xlsx worksheet. currentRow holds the next row to write, so
        /// the test currentRow &gt; FileRowLimit first becomes true once row 1048576 has been
        /// written.
        /// </summary>
        private const long FileRowLimit = 1048576;

        /// <summary>
        /// Colour name that CreateStylesheet maps to the foreground of fill 2, the fill used by
        /// header style 1. An empty string matches no named case there and takes the default
        /// branch.
        /// </summary>
        private string MainSheetTabColor = string.Empty;

        /// <summary>
        /// Colour name that CreateStylesheet maps to the foreground of fill 3 in the same way. An
        /// empty string likewise takes the default branch.
        /// </summary>
        private string ReportSheetTabColor = string.Empty;
        /// <summary>
        /// Row at which a new sheet's header row is written. WriteIntoAnotherSheet sets it to 3
        /// together with currentRow.
        /// </summary>
        internal uint dataStartRow = 3;
        /// <summary>Initializes a new instance of the <see cref="XlsxMetadataFileWriter"/> class.</summary>
        /// <param name="xlsxFile">XLSX file to be generated.</param>
        public XlsxMetadataFileWriter(string type, Core.FileWriter.XlsxFile xlsxFile) : base(type, xlsxFile.FilePath)
        {
            // Sets the inherited extension. The file path reached the base class through the
            // constructor call above.
            Extension = ".xlsx";
            // Kept so that OnBeforeSave, WriteIntoAnotherSheet and the document hooks reach the
            // same file whose path was given to the base class.
            this.Output = xlsxFile;
        }

        internal override void CreateDocument()
        {
            // Document creation is left entirely to the XlsxFile. No worksheet exists until
            // OnBeforeSave adds one.
            Output.CreateDocument();
        }

        internal override void WriteContent()
        {
            // Only opens the file through the XlsxFile. Cells are written later by WriteColumns
            // and WriteMetadata, through the writer that OnBeforeSave creates.
            Output.OpenDocument();
        }

        /// <summary>
        /// Write the column headers into the file.
        /// </summary>
        /// <param name="metadataColumns">Columns that needs to be written.</param>
        internal override void WriteColumns(List<string> metadataColumns)
        {
            try
            {
                // The list is kept by reference so WriteIntoAnotherSheet can repeat the same
                // header row on each new sheet. Any later change the caller makes to this list
                // therefore shows up in those repeated headers.
                columnHeaderCache = metadataColumns;

                int columnSize = metadataColumns.Count;
                // Column letters are computed once per call and reused for every cell reference in
                // the row. Index 0 gives A and index 26 gives AA.
                string[] cellNames = new string[columnSize];

                // Distinguished column names in abc i.e. A, B, C...
                for (int i = 0; i < columnSize; i++)
                {
                    cellNames[i] = GetExcelColumnName(i);
                }

                // A single Row element with the current row number holds all header cells. It must
                // be closed by the WriteEndElement below before any other row is started.
                this.xlsxWriter.WriteStartElement(new Row() { RowIndex = currentRow });

                for (int columnIndex = 0; columnIndex <= columnSize - 1; columnIndex++)
                {
                    string originalColName = string.Empty;
                    string columnName = metadataColumns[columnIndex];
                    originalColName = columnName;
                    // The match ignores case and the original casing is kept. "file size"
                    // therefore becomes "file size (Bytes)".
                    if (columnName.Equals("File Size", StringComparison.InvariantCultureIgnoreCase))
                    {
                        columnName += " (Bytes)";
                        originalColName = columnName;
                    }
                    var decodevalue = string.Empty;
                    // DecodeName turns _xHHHH_ escapes back into characters, so an internal header
                    // such as Due_x0020_Date is shown as "Due Date".
                    decodevalue = XmlConvert.DecodeName(originalColName);

                    // A header that decodes to an empty string gets no cell. Later headers still
                    // use their own letters, because each reference comes from columnIndex, so
                    // that position is simply left blank.
                    if (decodevalue != "")
                    {
                        // Style 1 is the bold, filled, bordered format at position 1 of the
                        // CellFormats that CreateStylesheet builds. The reference is the letter
                        // plus the row number, for example B1 for the second header on the first
                        // sheet.
                        this.AppendTextCell(cellNames[columnIndex] + currentRow.ToString(), decodevalue, this.xlsxWriter, 1);
                    }
                }

                this.xlsxWriter.WriteEndElement();

                // The counter is advanced once for the header row, so the first data row from
                // WriteMetadata lands directly below the headers.
                this.currentRow++;
            }
            catch (Exception ex)
            {
                // Any failure is logged with an empty id and swallowed, including the failure
                // caused by a null writer when OnBeforeSave has not run. If the exception came
                // before the increment, currentRow is not advanced.
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                Guid.Empty,
                "MetadataFileWriter.XLSXFileWriter",
                "WriteMetadataColumnsInFile",
                new[] { ex.Message });
            }
        }

        /// <summary>
        /// Write the metadata into the file.
        /// </summary>
        /// <param name="allRows">Rows that needs to be written.</param>
        internal override void WriteMetadata(Dictionary<string, Dictionary<string, string>> allRows, List<string> columnHeaders)
        {
            try
            {
                // The limit is checked once per call, before this batch is written. When the sheet
                // is already full, a new sheet with a repeated header row is started first.
                if (currentRow > FileRowLimit)
                {
                    this.WriteIntoAnotherSheet();
                }

                // Cells follow columnHeaders, not the keys of each row dictionary. Cells therefore
                // keep header order, and keys that are not headers are ignored.
                int columnSize = columnHeaders.Count;
                // The parse targets are shared by all cells. Each TryParse overwrites them, so no
                // value carries over from one cell to the next.
                long intValue = 0;
                double doubleValue = 0;

                string[] cellNames = new string[columnSize];

                // Distinguished column names in abc i.e. A, B, C...
                for (int i = 0; i < columnSize; i++)
                {
                    cellNames[i] = this.GetExcelColumnName(i);
                }

                // The outer keys are never written. Only the inner dictionaries become rows, in
                // the outer dictionary's enumeration order.
                foreach (KeyValuePair<string, Dictionary<string, string>> eachrow in allRows)
                {
                    try
                    {
                        // A null row dictionary produces no Row element and uses no row number.
                        if (eachrow.Value != null)
                        {
                            this.xlsxWriter.WriteStartElement(new Row() { RowIndex = currentRow });

                            Dictionary<string, string> each = eachrow.Value;

                            for (int columnIndex = 0; columnIndex <= columnSize - 1; columnIndex++)
                            {
                                try
                                {
                                    string header = columnHeaders[columnIndex];
                                    string value = "";
                                    // For a header missing from this row, TryGetValue leaves value
                                    // null. The null check below turns any null result into an
                                    // empty string, which fails both number parses and is written
                                    // as an empty text cell.
                                    each.TryGetValue(header, out value);

                                    // Values can carry the same _xHHHH_ escapes as headers. They
                                    // are decoded before any type test, so the decoded text is
                                    // what gets parsed and written.
                                    value = XmlConvert.DecodeName(value);
                                    if (value == null)
                                    {
                                        value = string.Empty;
                                    }

                                    // These three headers are matched exactly and with case. Their
                                    // cells get a HYPERLINK formula in which both the link and the
                                    // display text are the cell value.
                                    if (header == "Source URL" || header == "Destination Path" || header == "Item Attachments")
                                    {
                                        string url = value.DoubleQuoted();

                                        Cell cell = new Cell();
                                        // The cached value stored beside the formula is the
                                        // DoubleQuoted form of the value, while the formula below
                                        // is built from the raw value.
                                        cell.CellValue = new CellValue(url);
                                        cell.CellReference = cellNames[columnIndex] + currentRow.ToString();
                                        cell.DataType = CellValues.String;
                                        // Hyperlink cells use the default format at index 0, the
                                        // same as other data cells.
                                        cell.StyleIndex = 0;

                                        // For example, the value a"b becomes the literal "a""b",
                                        // giving HYPERLINK("a""b","a""b"). Without the doubled
                                        // quote, the embedded quote would end the string early and
                                        // break the formula.
                                        string formulaLiteral = ToFormulaStringLiteral(value);
                                        cell.CellFormula = new CellFormula(string.Format("HYPERLINK({0},{1})", formulaLiteral, formulaLiteral));
                                        // The fully built cell is written as it is, with its
                                        // formula, cached value and data type already set.
                                        this.AppendHyperLinkCell(cell);
                                    }
                                    else if (long.TryParse(value, out intValue))
                                    {
                                        // Round-tripping through ToString normalises the text, so
                                        // "007" becomes "7" and "+12" becomes "12". long.TryParse
                                        // uses the current culture and the default integer style,
                                        // so "1,000" or "1.5" fail here and fall through to the
                                        // double test.
                                        value = intValue.ToString();
                                        // The integer text is culture-neutral, which is the form a
                                        // Number cell expects.
                                        this.AppendNumericCell(cellNames[columnIndex] + currentRow.ToString(), value, this.xlsxWriter, 0);
                                    }
                                    else if (double.TryParse(value, out doubleValue))
                                    {
                                        // A version string such as "1.0" parses as a double, and
                                        // as a number it would show as 1. Written as text it keeps
                                        // its "1.0" form; the header comparison ignores case.
                                        if (header.Equals("_UIVersionString", StringComparison.InvariantCultureIgnoreCase))
                                        {
                                            this.AppendTextCell(cellNames[columnIndex] + currentRow.ToString(), value, this.xlsxWriter, 0);
                                        }
                                        else
                                        {
                                            // The double is written back with invariant
                                            // culture formatting. Spreadsheet number cells
                                            // expect a culture-neutral form.
                                            value = doubleValue.ToString(CultureInfo.InvariantCulture);
                                            // For example, under a culture that uses comma
                                            // decimals, "3,5" parses to 3.5 and is stored as
                                            // "3.5".
                                            this.AppendNumericCell(cellNames[columnIndex] + currentRow.ToString(), value, this.xlsxWriter, 0);
                                        }
                                    }
                                    else
                                    {
                                        // Everything else, including empty values, is written as
                                        // literal text with style 0.
                                        this.AppendTextCell(cellNames[columnIndex] + currentRow.ToString(), value, this.xlsxWriter, 0);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A failing cell is logged and skipped, and the loop moves on
                                    // to the next column. The row is still closed and counted,
                                    // with that position left blank.
                                    Diagnostics2.ErrorLogger.GetInstance().WriteError(
                                               Guid.NewGuid(),
                                               "MetadataFileWriter.XLSXFileWriter",
                                               "WriteMetadataRowsInFile",
                                               new[] { "field enumeration", ex.Message });
                                }
                            }

                            // Incrementing before closing the element does not change this row's
                            // index, because RowIndex was already written with the start element.
                            this.currentRow++;

                            this.xlsxWriter.WriteEndElement();
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception that escapes the field loop skips the rest of that row, and
                        // the loop moves on to the next dictionary entry. The stack trace is
                        // logged as well here.
                        Diagnostics2.ErrorLogger.GetInstance().WriteError(
                        Guid.NewGuid(),
                        "MetadataFileWriter.XLSXFileWriter",
                        "WriteMetadataRowsInFile",
                        new[] { "data enumeration", ex.Message, ex.StackTrace });
                    }
                }
            }
            catch (Exception ex)
            {
                // This catches failures before the row loop, for example a null allRows or
                // columnHeaders, or a failure while starting a new sheet.
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                        Guid.Empty,
                        "MetadataFileWriter.XLSXFileWriter",
                        "WriteMetadataRowsInFile",
                        new[] { ex.Message });
            }
        }

        /// <summary>
        /// Builds an Excel formula string literal, doubling embedded quotes as the formula syntax requires.
        /// </summary>
        private static string ToFormulaStringLiteral(string text)
        {
            // A null input gives an empty literal, two quote characters with nothing between them.
            // The value a"b gives "a""b".
            return "\"" + (text ?? string.Empty).Replace("\"", "\"\"") + "\"";
        }

        private void AppendHyperLinkCell(Cell cell)
        {
            try
            {
                // Writes a cell that the caller has fully prepared, used for the hyperlink cells
                // built in WriteMetadata.
                this.xlsxWriter.WriteElement(cell);
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                       Guid.NewGuid(),
                       "XlsxFileWriter",
                       "AppendHyperLinkCell",
                       new[] { ex.Message });
            }
        }

        /// <summary>
        /// Repeats the limit test itself, so calling it before the sheet is full has no effect.
        /// </summary>
        public void WriteIntoAnotherSheet()
        {
            try
            {
                if (currentRow > FileRowLimit)
                {
                    // The suffix counter advances before the new sheet is named, so sheets started
                    // by successive overflows get distinct names.
                    xlsCountIterator++;

                    // Close the sheet where the data was written
                    this.xlsxWriter.WriteEndElement(); // SheetData
                    // Only SheetData is ended explicitly before this writer is closed. The field
                    // is then pointed at a new writer for the new part.
                    this.xlsxWriter.Close();

                    // The id is raised before use, so each added sheet's SheetId is one above the
                    // previous value held by the XlsxFile.
                    this.Output.NextSheetId++;
                    // The new part must exist before its relationship id can be read for the Sheet
                    // entry below.
                    WorksheetPart worksheetPart = this.Output.MainWorkbookPart.AddNewPart<WorksheetPart>();
                    Sheets sheets = this.Output.MainWorkbookPart.Workbook.GetFirstChild<Sheets>();
                    // The name is local time down to the second, with hyphens because sheet names
                    // may not contain colons. The counter is appended, so the first overflow sheet
                    // ends in 2 and stays distinct from the first sheet created in the same
                    // second.
                    Sheet sheet = new Sheet() { Id = this.Output.MainWorkbookPart.GetIdOfPart(worksheetPart), SheetId = this.Output.NextSheetId, Name = DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss") + xlsCountIterator.ToString() };
                    // Appending to the workbook's Sheets list is what makes the new part appear as
                    // a tab.
                    sheets.Append(sheet);

                    // The new writer opens the Worksheet root of the new part. It stays open until
                    // the next overflow or until FinalizeDocument.
                    this.xlsxWriter = OpenXmlWriter.Create(worksheetPart);
                    this.xlsxWriter.WriteStartElement(new Worksheet());

                    //////Add Column Widths..
                    this.xlsxWriter.WriteStartElement(new Columns());
                    // Columns must be written before SheetData, because the worksheet schema fixes
                    // that child order. The single Column entry spans columns 1 to 2, that is A
                    // and B, and sets width 35 with the best-fit flag.
                    List<OpenXmlAttribute> oxa = new List<OpenXmlAttribute>();
                    oxa.Add(new OpenXmlAttribute("min", null, "1"));
                    oxa.Add(new OpenXmlAttribute("max", null, "2"));
                    oxa.Add(new OpenXmlAttribute("width", null, "35"));
                    oxa.Add(new OpenXmlAttribute("bestfit", null, "1"));
                    this.xlsxWriter.WriteStartElement(new Column(), oxa);
                    // Ends the Column element and then the Columns element, leaving the writer
                    // directly under Worksheet.
                    this.xlsxWriter.WriteEndElement();
                    this.xlsxWriter.WriteEndElement();

                    ///// write data here...
                    this.xlsxWriter.WriteStartElement(new SheetData());
                    // The new sheet leaves rows 1 and 2 empty. Both counters are set to 3,
                    // WriteColumns writes the cached headers at row 3, and currentRow moves to 4
                    // for the data.
                    this.currentRow = 3;
                    this.dataStartRow = currentRow;
                    // Uses the headers cached by the last WriteColumns call. If WriteColumns never
                    // ran, the cache is null, this call fails inside its own try block, and the
                    // new sheet gets no header row.
                    this.WriteColumns(this.columnHeaderCache);
                }
            }
            catch (Exception ex)
            {
                // The failure is logged and swallowed, and later writes use whatever writer
                // xlsxWriter holds at that point.
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                       Guid.Empty,
                       "MetadataFileWriter.XLSXFileWriter",
                       "WriteIntoAnotherSheet",
                       new[] { ex.Message });
            }
        }

        /// <summary>
        /// Gets excel column name i.e. for 0 returns A, 25 returns Z.
        /// </summary>
        /// <param name="colIndex">Column Index.</param>
        /// <returns>Excel column name.</returns>
        internal string GetExcelColumnName(int colIndex)
        {
            // This is the value returned when the conversion throws.
            string excelColumnName = "";

            try
            {
                // Single letters cover indices 0 to 25, so 0 gives A and 25 gives Z.
                if (colIndex < 26)
                {
                    return (char)('A' + colIndex) + string.Empty;
                }

                // The quotient picks the first letter and the remainder the second. 26 gives
                // 26/26=1, which is A, and 26%26=0, which is A, so AA. 51 gives AZ, 52 gives BA,
                // and 701 gives 26 and 25, which is ZZ.
                char firstChar = (char)('A' + (colIndex / 26) - 1);
                char secondChar = (char)('A' + (colIndex % 26));

                excelColumnName = string.Format("{0}{1}", firstChar, secondChar);
            }
            catch (Exception ex)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                      Guid.NewGuid(),
                      "MetadataFileWriter.XLSXFileWriter",
                      "GetExcelColumnName",
                      new[] { ex.Message });
            }

            return excelColumnName;
        }

        /// <summary>
        /// Creates the first sheet for this writer and opens xlsxWriter on it. WriteColumns and
        /// WriteMetadata can only write after this has run.
        /// </summary>
        internal override void OnBeforeSave()
        {
            try
            {
                // Without a workbook part nothing is created and xlsxWriter stays null. Later
                // writes then fail inside their own try blocks and are only logged.
                if (this.Output.MainWorkbookPart != null)
                {
                    // The part is added first so that its relationship id is available when the
                    // Sheet entry is built below.
                    WorksheetPart worksheet = this.Output.MainWorkbookPart.AddNewPart<WorksheetPart>();
                    Sheets sheetPartsWork = null;
                    if (this.Output.MainWorkbookPart.Workbook.Sheets != null)
                    {
                        sheetPartsWork = this.Output.MainWorkbookPart.Workbook.GetFirstChild<Sheets>();

                        if (sheetPartsWork != null)
                        {
                            // With existing sheets, the id is first set from their count and then
                            // raised once more below. For example, two existing sheets give 3 and
                            // then 4, and 4 becomes this sheet's SheetId.
                            this.Output.NextSheetId = (uint)(sheetPartsWork.Count() + 1);
                        }

                        // The row counter restarts at 1 only on this branch. When a Sheets element
                        // has to be created instead, currentRow keeps its current value.
                        this.currentRow = 1;
                        this.Output.NextSheetId = this.Output.NextSheetId + 1;
                    }
                    else
                    {
                        // A workbook without a Sheets element gets an empty one. NextSheetId then
                        // keeps whatever value the XlsxFile already held.
                        sheetPartsWork = this.Output.MainWorkbookPart.Workbook.AppendChild(new Sheets());
                    }

                    // A stylesheet is generated only when none exists. An existing styles part is
                    // kept, and style indices 0 and 1 then mean whatever that stylesheet defines
                    // at those positions.
                    if (this.Output.MainWorkbookPart.WorkbookStylesPart == null ||
                        this.Output.MainWorkbookPart.WorkbookStylesPart.Stylesheet == null)
                    {
                        WorkbookStylesPart stylesPart = this.Output.MainWorkbookPart.AddNewPart<WorkbookStylesPart>();
                        stylesPart.Stylesheet = this.CreateStylesheet();
                        // Saves the generated stylesheet into its part straight away.
                        stylesPart.Stylesheet.Save();
                    }

                    // The sheet is named with the local time to the second, using hyphens instead
                    // of colons, and is linked to the new part through its relationship id.
                    Sheet examplesworksheet = new Sheet()
                    {
                        Id = this.Output.MainWorkbookPart.GetIdOfPart(worksheet),
                        SheetId = this.Output.NextSheetId,
                        Name = DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss")
                    };
                    // Appended after any existing sheets, so its tab comes last.
                    sheetPartsWork.Append(examplesworksheet);

                    // From here on every cell write goes into this part, until
                    // WriteIntoAnotherSheet replaces the writer.
                    this.xlsxWriter = OpenXmlWriter.Create(worksheet);
                    this.xlsxWriter.WriteStartElement(new Worksheet());

                    //////Add Column Widths..
                    this.xlsxWriter.WriteStartElement(new Columns());
                    // This width setup matches the one in WriteIntoAnotherSheet. Changing one
                    // without the other gives overflow sheets different column widths from the
                    // first sheet.
                    List<OpenXmlAttribute> oxa = new List<OpenXmlAttribute>();
                    oxa.Add(new OpenXmlAttribute("min", null, "1"));
                    oxa.Add(new OpenXmlAttribute("max", null, "2"));
                    oxa.Add(new OpenXmlAttribute("width", null, "35"));
                    oxa.Add(new OpenXmlAttribute("bestfit", null, "1"));
                    this.xlsxWriter.WriteStartElement(new Column(), oxa);
                    this.xlsxWriter.WriteEndElement();
                    this.xlsxWriter.WriteEndElement();

                    ///// write data here...
                    this.xlsxWriter.WriteStartElement(new SheetData());
                }
            }
            catch (Exception ex)
            {
                // The failure is logged under a method name different from this one, so log
                // searches should use that name.
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                        Guid.Empty,
                        "MetadataFileWriter.XLSXFileWriter",
                        "CreateNewWorkSheetPartForList",
                        new[] { ex.Message });
            }
        }

        internal override void FinalizeDocument()
        {
            // Only the current writer is closed here, which is the last sheet's writer. Earlier
            // sheets' writers were already closed by WriteIntoAnotherSheet. If OnBeforeSave
            // created no writer, nothing happens.
            if (this.xlsxWriter != null)
            {
                this.xlsxWriter.Close();
                this.xlsxWriter.Dispose();
            }
        }

        /// <summary>
        /// Writes one cell with the inline string data type, so the text goes straight into the
        /// sheet without a shared string table. styleId is an index into the CellFormats built by
        /// CreateStylesheet.
        /// </summary>
        private void AppendTextCell(string cellReference, string cellStringValue, OpenXmlWriter writer, int styleId)
        {
            try
            {
                // Add a new Excel Cell to our Row
                Cell cell = new Cell();
                cell.CellValue = new CellValue(cellStringValue);
                cell.CellReference = cellReference;
                cell.DataType = CellValues.String;
                cell.StyleIndex = (uint)styleId;
                // The cell goes inside whichever Row element the caller has open on this writer.
                writer.WriteElement(cell);
            }
            catch (Exception ex)
            {
                // The failing text is logged with the message, and the row continues without this
                // cell.
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                       Guid.NewGuid(),
                       "XlsxFileWriter",
                       "AppendTextCell",
                       new[] { cellStringValue, ex.Message });
            }
        }

        /// <summary>
        /// Callers pass text already in culture-neutral form, either an integer ToString or a
        /// double formatted with InvariantCulture, because that is what a Number cell value must
        /// hold.
        /// </summary>
        private void AppendNumericCell(string cellReference, string cellStringValue, OpenXmlWriter writer, int styleId)
        {
            try
            {
                // Add a new Excel Cell to our Row
                Cell cell = new Cell();
                cell.CellValue = new CellValue(cellStringValue);
                cell.CellReference = cellReference;
                cell.DataType = CellValues.Number;
                cell.StyleIndex = (uint)styleId;
                writer.WriteElement(cell);
            }
            catch (Exception ex)
            {
                // Unlike the text variant, the value itself is not logged here.
                Diagnostics2.ErrorLogger.GetInstance().WriteError(
                Guid.NewGuid(),
                "XlsxFileWriter",
                "AppendNumericCell",
                new[] { ex.Message });
            }
        }

        /// <summary>
        /// Generate style sheet to render colors in xlsx file.
        /// </summary>
        /// <returns>Stylesheet.</returns>
        internal Stylesheet CreateStylesheet()
        {
            // Builds a stylesheet in which list positions act as ids. A CellFormat's FontId,
            // FillId and BorderId index the Fonts, Fills and Borders lists in append order, and a
            // cell's StyleIndex indexes CellFormats. Reordering any Append call shifts these ids.
            Stylesheet styleSheet1 = new Stylesheet() { MCAttributes = new MarkupCompatibilityAttributes() { Ignorable = "x14ac" } };
            // x14ac is declared and marked ignorable through the mc namespace, so readers that do
            // not know it skip it instead of rejecting the part.
            styleSheet1.AddNamespaceDeclaration("mc", "http://schemas.openxmlformats.org/markup-compatibility/2006");
            styleSheet1.AddNamespaceDeclaration("x14ac", "http://schemas.microsoft.com/office/spreadsheetml/2009/9/ac");

            Fonts fonts1 = new Fonts() { Count = (UInt32Value)1U, KnownFonts = true };

            // Font 0, used by the default format: 11 point Calibri with theme colour 1.
            DocumentFormat.OpenXml.Spreadsheet.Font font1 = new DocumentFormat.OpenXml.Spreadsheet.Font();
            FontSize fontSize1 = new FontSize() { Val = 11D };
            Color color1 = new Color() { Theme = (UInt32Value)1U };
            FontName fontName1 = new FontName() { Val = "Calibri" };
            FontFamilyNumbering fontFamilyNumbering1 = new FontFamilyNumbering() { Val = 2 };
            FontScheme fontScheme1 = new FontScheme() { Val = FontSchemeValues.Minor };

            font1.Append(fontSize1);
            font1.Append(color1);
            font1.Append(fontName1);
            font1.Append(fontFamilyNumbering1);
            font1.Append(fontScheme1);

            // Font 1, used by the header format at index 1: bold Calibri with theme colour 1 and
            // no size of its own.
            DocumentFormat.OpenXml.Spreadsheet.Font font2 = new DocumentFormat.OpenXml.Spreadsheet.Font(new Bold(), new DocumentFormat.OpenXml.Spreadsheet.Color()
            {
                Theme = (UInt32Value)1U
            }, new FontName()
            {
                Val = "Calibri"
            }, new FontFamilyNumbering()
            {
                Val = 2
            });

            // Font 2: bold and underlined, with a fixed RGB colour.
            DocumentFormat.OpenXml.Spreadsheet.Font font3 = new DocumentFormat.OpenXml.Spreadsheet.Font(new Bold(), new Underline(),
                            new DocumentFormat.OpenXml.Spreadsheet.Color()
            {
                Rgb = "00008B"
            }, new FontName()
            {
                Val = "Calibri"
            }, new FontFamilyNumbering()
            {
                Val = 2
            });

            // Font 3: bold, with a fixed RGB colour.
            DocumentFormat.OpenXml.Spreadsheet.Font font4 = new DocumentFormat.OpenXml.Spreadsheet.Font(new Bold(), new DocumentFormat.OpenXml.Spreadsheet.Color()
            {
                Rgb = "00FF4500"
            }, new FontName()
            {
                Val = "Calibri"
            }, new FontFamilyNumbering()
            {
                Val = 2
            });

            // Fonts 4, 5 and 6 differ mainly by size: 16 bold, 20 and 15.
            DocumentFormat.OpenXml.Spreadsheet.Font font5 = new DocumentFormat.OpenXml.Spreadsheet.Font(new Bold(), new FontName()
            {
                Val = "Calibri"
            }, new FontFamilyNumbering()
            {
                Val = 2
            }, new FontSize()
            {
                Val = 16
            });

            DocumentFormat.OpenXml.Spreadsheet.Font font6 = new DocumentFormat.OpenXml.Spreadsheet.Font(new FontName()
            {
                Val = "Calibri"
            }, new FontFamilyNumbering()
            {
                Val = 2
            }, new FontSize()
            {
                Val = 20
            });

            DocumentFormat.OpenXml.Spreadsheet.Font font7 = new DocumentFormat.OpenXml.Spreadsheet.Font(new FontName()
            {
                Val = "Calibri"
            }, new FontFamilyNumbering()
            {
                Val = 2
            }, new FontSize()
            {
                Val = 15
            });

            // Fonts 7 and 8 are bold, each with its own fixed colour. Font 8 is used only by the
            // last cell format.
            DocumentFormat.OpenXml.Spreadsheet.Font font8 = new DocumentFormat.OpenXml.Spreadsheet.Font(new Bold(), new DocumentFormat.OpenXml.Spreadsheet.Color()
            {
                Rgb = "808080"
            }, new FontName()
            {
                Val = "Calibri"
            }, new FontFamilyNumbering()
            {
                Val = 2
            });

            DocumentFormat.OpenXml.Spreadsheet.Font font9 = new DocumentFormat.OpenXml.Spreadsheet.Font(new Bold(), new DocumentFormat.OpenXml.Spreadsheet.Color()
            {
                Rgb = "FF0000"
            }, new FontName()
            {
                Val = "Calibri"
            }, new FontFamilyNumbering()
            {
                Val = 2
            });

            // Append order sets FontId, from font1 at 0 through font9 at 8.
            fonts1.Append(font1);
            fonts1.Append(font2);
            fonts1.Append(font3);
            fonts1.Append(font4);
            fonts1.Append(font5);
            fonts1.Append(font6);
            fonts1.Append(font7);
            fonts1.Append(font8);
            fonts1.Append(font9);
            Fills fills1 = new Fills() { Count = (UInt32Value)5U };

            // Fills 0 and 1 hold the None and Gray125 patterns that spreadsheet applications
            // reserve at those positions. Custom fills therefore start at index 2.
            Fill fill1 = new Fill();
            PatternFill patternFill1 = new PatternFill() { PatternType = PatternValues.None };

            fill1.Append(patternFill1);

            Fill fill2 = new Fill();
            PatternFill patternFill2 = new PatternFill() { PatternType = PatternValues.Gray125 };

            fill2.Append(patternFill2);

            Fill fill3 = new Fill();

            PatternFill patternFill3 = new PatternFill() { PatternType = PatternValues.Solid };

            ForegroundColor foregroundColor1 = new ForegroundColor();
            // Fill 2, the header fill, takes its foreground from MainSheetTabColor by name. Any
            // name without a case, including the empty string, takes the default.
            if (MainSheetTabColor != null)
            {
                switch (MainSheetTabColor)
                {
                    case "WhiteSmoke":
                        foregroundColor1 = new ForegroundColor { Rgb = "00F5F5F5" };
                        break;

                    case "Snow":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFFAFA" };
                        break;

                    case "MistyRose":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFE4E1" };
                        break;

                    case "Seashell":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFF5EE" };
                        break;

                    case "Linen":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FAF0E6" };
                        break;

                    case "AntiqueWhite":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FAEBD7" };
                        break;

                    case "BlanchedAlmond":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFEBCD" };
                        break;

                    case "PapayaWhip":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFEFD5" };
                        break;

                    case "OldLace":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FDF5E6" };
                        break;

                    case "FloralWhite":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFFAF0" };
                        break;

                    case "Cornsilk":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFF8DC" };
                        break;

                    case "LemonChiffon":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFFACD" };
                        break;

                    case "Beige":
                        foregroundColor1 = new ForegroundColor { Rgb = "00F5F5DC" };
                        break;

                    case "LightGoldenrodYellow":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FAFAD2" };
                        break;

                    case "LightYellow":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFFFE0" };
                        break;

                    case "Ivory":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFFFF0" };
                        break;

                    case "MintCream":
                        foregroundColor1 = new ForegroundColor { Rgb = "00F5FFFA" };
                        break;

                    case "Azure":
                        foregroundColor1 = new ForegroundColor { Rgb = "00F0FFFF" };
                        break;

                    case "LightCyan":
                        foregroundColor1 = new ForegroundColor { Rgb = "00E0FFFF" };
                        break;

                    case "AliceBlue":
                        foregroundColor1 = new ForegroundColor { Rgb = "AliceBlue" };
                        break;

                    case "Lavender":
                        foregroundColor1 = new ForegroundColor { Rgb = "00E6E6FA" };
                        break;

                    case "GhostWhite":
                        foregroundColor1 = new ForegroundColor { Rgb = "00F8F8FF" };
                        break;

                    case "LavenderBlush":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFF0F5" };
                        break;

                    case "Gainsboro":
                        foregroundColor1 = new ForegroundColor { Rgb = "00DCDCDC" };
                        break;

                    case "LightGrey":
                        foregroundColor1 = new ForegroundColor { Rgb = "00D3D3D3" };
                        break;

                    case "PeachPuff":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFDAB9" };
                        break;

                    case "Bisque":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFE4C4" };
                        break;

                    case "NavajoWhite":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFDEAD" };
                        break;

                    case "Moccasin":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFE4B5" };
                        break;

                    case "Wheat":
                        foregroundColor1 = new ForegroundColor { Rgb = "00F5DEB3" };
                        break;

                    case "Pink":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFC0CB" };
                        break;

                    case "LightPink":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFB6C1" };
                        break;

                    case "Silver":
                        foregroundColor1 = new ForegroundColor { Rgb = "00C0C0C0" };
                        break;

                    case "LightGreen":
                        foregroundColor1 = new ForegroundColor { Rgb = "0090EE90" };
                        break;

                    case "PaleGreen":
                        foregroundColor1 = new ForegroundColor { Rgb = "0098FB98" };
                        break;

                    case "Aquamarine":
                        foregroundColor1 = new ForegroundColor { Rgb = "007FFFD4" };
                        break;

                    case "PowderBlue":
                        foregroundColor1 = new ForegroundColor { Rgb = "00B0E0E6" };
                        break;

                    case "LightBlue":
                        foregroundColor1 = new ForegroundColor { Rgb = "00ADD8E6" };
                        break;

                    case "SkyBlue":
                        foregroundColor1 = new ForegroundColor { Rgb = "0087CEEB" };
                        break;

                    case "LightSkyBlue":
                        foregroundColor1 = new ForegroundColor { Rgb = "0087CEFA" };
                        break;

                    case "LightSteelBlue":
                        foregroundColor1 = new ForegroundColor { Rgb = "00B0C4DE" };
                        break;

                    case "HotPink":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FF69B4" };
                        break;

                    case "RosyBrown":
                        foregroundColor1 = new ForegroundColor { Rgb = "00BC8F8F" };
                        break;

                    case "Tomato":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FF6347" };
                        break;

                    case "SandyBrown":
                        foregroundColor1 = new ForegroundColor { Rgb = "00F4A460" };
                        break;

                    case "CornflowerBlue":
                        foregroundColor1 = new ForegroundColor { Rgb = "006495ED" };
                        break;

                    case "Red":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FF0000" };
                        break;

                    case "OrangeRed":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FF4500" };
                        break;

                    case "Orange":
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFA500" };
                        break;

                    case "GreenYellow":
                        foregroundColor1 = new ForegroundColor { Rgb = "00ADFF2F" };
                        break;

                    case "Blue":
                        foregroundColor1 = new ForegroundColor { Rgb = "000000FF" };
                        break;

                    case "Chocolate":
                        foregroundColor1 = new ForegroundColor { Rgb = "00D2691E" };
                        break;

                    case "LightSeaGreen":
                        foregroundColor1 = new ForegroundColor { Rgb = "0020B2AA" };
                        break;

                    case "Olive":
                        foregroundColor1 = new ForegroundColor { Rgb = "00808000" };
                        break;

                    case "Green":
                        foregroundColor1 = new ForegroundColor { Rgb = "00008000" };
                        break;

                    case "Black":
                        foregroundColor1 = new ForegroundColor { Rgb = "00000000" };
                        break;

                    default:
                        foregroundColor1 = new ForegroundColor { Rgb = "00FFFFFF" };
                        break;
                }
            }
            else
            {
                // Used only when the colour name is null.
                foregroundColor1 = new ForegroundColor { Rgb = "00B0E0E6" };
            }
            BackgroundColor backgroundColor1 = new BackgroundColor() { Indexed = (UInt32Value)64U };

            // For a solid pattern the foreground colour is the one shown; the background is
            // written as well.
            patternFill3.Append(foregroundColor1);
            patternFill3.Append(backgroundColor1);

            fill3.Append(patternFill3);

            Fill fill4 = new Fill();

            PatternFill patternFill4 = new PatternFill() { PatternType = PatternValues.Solid };

            ForegroundColor foregroundColor2 = new ForegroundColor() { Rgb = "0000FFFF" };

            // Fill 3 takes its foreground from ReportSheetTabColor in the same way and has a fixed
            // background colour.
            if (ReportSheetTabColor != null)
            {
                switch (ReportSheetTabColor)
                {
                    case "WhiteSmoke":
                        foregroundColor2 = new ForegroundColor { Rgb = "00F5F5F5" };
                        break;

                    case "Snow":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFFAFA" };
                        break;

                    case "MistyRose":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFE4E1" };
                        break;

                    case "Seashell":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFF5EE" };
                        break;

                    case "Linen":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FAF0E6" };
                        break;

                    case "AntiqueWhite":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FAEBD7" };
                        break;

                    case "BlanchedAlmond":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFEBCD" };
                        break;

                    case "PapayaWhip":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFEFD5" };
                        break;

                    case "OldLace":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FDF5E6" };
                        break;

                    case "FloralWhite":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFFAF0" };
                        break;

                    case "Cornsilk":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFF8DC" };
                        break;

                    case "LemonChiffon":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFFACD" };
                        break;

                    case "Beige":
                        foregroundColor2 = new ForegroundColor { Rgb = "00F5F5DC" };
                        break;

                    case "LightGoldenrodYellow":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FAFAD2" };
                        break;

                    case "LightYellow":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFFFE0" };
                        break;

                    case "Ivory":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFFFF0" };
                        break;

                    case "MintCream":
                        foregroundColor2 = new ForegroundColor { Rgb = "00F5FFFA" };
                        break;

                    case "Azure":
                        foregroundColor2 = new ForegroundColor { Rgb = "00F0FFFF" };
                        break;

                    case "LightCyan":
                        foregroundColor2 = new ForegroundColor { Rgb = "00E0FFFF" };
                        break;

                    case "AliceBlue":
                        foregroundColor2 = new ForegroundColor { Rgb = "AliceBlue" };
                        break;

                    case "Lavender":
                        foregroundColor2 = new ForegroundColor { Rgb = "00E6E6FA" };
                        break;

                    case "GhostWhite":
                        foregroundColor2 = new ForegroundColor { Rgb = "00F8F8FF" };
                        break;

                    case "LavenderBlush":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFF0F5" };
                        break;

                    case "Gainsboro":
                        foregroundColor2 = new ForegroundColor { Rgb = "00DCDCDC" };
                        break;

                    case "LightGrey":
                        foregroundColor2 = new ForegroundColor { Rgb = "00D3D3D3" };
                        break;

                    case "PeachPuff":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFDAB9" };
                        break;

                    case "Bisque":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFE4C4" };
                        break;

                    case "NavajoWhite":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFDEAD" };
                        break;

                    case "Moccasin":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFE4B5" };
                        break;

                    case "Wheat":
                        foregroundColor2 = new ForegroundColor { Rgb = "00F5DEB3" };
                        break;

                    case "Pink":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFC0CB" };
                        break;

                    case "LightPink":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFB6C1" };
                        break;

                    case "Silver":
                        foregroundColor2 = new ForegroundColor { Rgb = "00C0C0C0" };
                        break;

                    case "LightGreen":
                        foregroundColor2 = new ForegroundColor { Rgb = "0090EE90" };
                        break;

                    case "PaleGreen":
                        foregroundColor2 = new ForegroundColor { Rgb = "0098FB98" };
                        break;

                    case "Aquamarine":
                        foregroundColor2 = new ForegroundColor { Rgb = "007FFFD4" };
                        break;

                    case "PowderBlue":
                        foregroundColor2 = new ForegroundColor { Rgb = "00B0E0E6" };
                        break;

                    case "LightBlue":
                        foregroundColor2 = new ForegroundColor { Rgb = "00ADD8E6" };
                        break;

                    case "SkyBlue":
                        foregroundColor2 = new ForegroundColor { Rgb = "0087CEEB" };
                        break;

                    case "LightSkyBlue":
                        foregroundColor2 = new ForegroundColor { Rgb = "0087CEFA" };
                        break;

                    case "LightSteelBlue":
                        foregroundColor2 = new ForegroundColor { Rgb = "00B0C4DE" };
                        break;

                    case "HotPink":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FF69B4" };
                        break;

                    case "RosyBrown":
                        foregroundColor2 = new ForegroundColor { Rgb = "00BC8F8F" };
                        break;

                    case "Tomato":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FF6347" };
                        break;

                    case "SandyBrown":
                        foregroundColor2 = new ForegroundColor { Rgb = "00F4A460" };
                        break;

                    case "CornflowerBlue":
                        foregroundColor2 = new ForegroundColor { Rgb = "006495ED" };
                        break;

                    case "Red":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FF0000" };
                        break;

                    case "OrangeRed":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FF4500" };
                        break;

                    case "Orange":
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFA500" };
                        break;

                    case "GreenYellow":
                        foregroundColor2 = new ForegroundColor { Rgb = "00ADFF2F" };
                        break;

                    case "Blue":
                        foregroundColor2 = new ForegroundColor { Rgb = "000000FF" };
                        break;

                    case "Chocolate":
                        foregroundColor2 = new ForegroundColor { Rgb = "00D2691E" };
                        break;

                    case "LightSeaGreen":
                        foregroundColor2 = new ForegroundColor { Rgb = "0020B2AA" };
                        break;

                    case "Olive":
                        foregroundColor2 = new ForegroundColor { Rgb = "00808000" };
                        break;

                    case "Green":
                        foregroundColor2 = new ForegroundColor { Rgb = "00008000" };
                        break;

                    case "Black":
                        foregroundColor2 = new ForegroundColor { Rgb = "00000000" };
                        break;

                    default:
                        foregroundColor2 = new ForegroundColor { Rgb = "00FFFFFF" };
                        break;
                }
            }
            else
            {
                // Used only when the report colour name is null.
                foregroundColor2 = new ForegroundColor { Rgb = "00B0E0E6" };
            }
            BackgroundColor backgroundColor2 = new BackgroundColor() { Rgb = "00FFA500" };

            patternFill4.Append(foregroundColor2);
            patternFill4.Append(backgroundColor2);

            fill4.Append(patternFill4);

            Fill fill5 = new Fill();

            PatternFill patternFill5 = new PatternFill() { PatternType = PatternValues.Solid };
            // Fill 4 uses fixed colours and is not affected by either colour field.
            ForegroundColor foregroundColor3 = new ForegroundColor() { Rgb = "FFFFFF00" };
            BackgroundColor backgroundColor3 = new BackgroundColor() { Indexed = (UInt32Value)64U };

            patternFill5.Append(foregroundColor3);
            patternFill5.Append(backgroundColor3);

            fill5.Append(patternFill5);

            // Append order sets FillId from 0 to 4. Index 2 is fill3, the header fill, and index 3
            // is fill4.
            fills1.Append(fill1);
            fills1.Append(fill2);
            fills1.Append(fill3);
            fills1.Append(fill4);
            fills1.Append(fill5);
            Borders borders1 = new Borders() { Count = (UInt32Value)1U };

            // Thin on all four sides with no diagonal. It becomes BorderId 1 because border2 is
            // appended before it.
            Border border1 = new Border();
            LeftBorder leftBorder1 = new LeftBorder() { Style = BorderStyleValues.Thin };
            RightBorder rightBorder1 = new RightBorder() { Style = BorderStyleValues.Thin };
            TopBorder topBorder1 = new TopBorder() { Style = BorderStyleValues.Thin };
            BottomBorder bottomBorder1 = new BottomBorder() { Style = BorderStyleValues.Thin };

            border1.Append(leftBorder1);
            border1.Append(rightBorder1);
            border1.Append(topBorder1);
            border1.Append(bottomBorder1);
            // The same thin box plus an empty diagonal. It is appended first, so it is BorderId 0,
            // the border of the default format.
            Border border2 = new Border();
            LeftBorder leftBorder2 = new LeftBorder() { Style = BorderStyleValues.Thin };
            RightBorder rightBorder2 = new RightBorder() { Style = BorderStyleValues.Thin };
            TopBorder topBorder2 = new TopBorder() { Style = BorderStyleValues.Thin };
            BottomBorder bottomBorder2 = new BottomBorder() { Style = BorderStyleValues.Thin };
            DiagonalBorder diagonalBorder1 = new DiagonalBorder();

            border2.Append(leftBorder2);
            border2.Append(rightBorder2);
            border2.Append(topBorder2);
            border2.Append(bottomBorder2);
            border2.Append(diagonalBorder1);

            // BorderId 2: thick left and thin right.
            Border border3 = new Border(new LeftBorder()
            {
                Style = BorderStyleValues.Thick
            }, new RightBorder()
            {
                Style = BorderStyleValues.Thin
            });

            // BorderId 3: thin right only.
            Border border4 = new Border(new RightBorder()
            {
                Style = BorderStyleValues.Thin
            });

            // BorderId 4: thick left, thin right and thin bottom.
            Border border5 = new Border(new LeftBorder()
            {
                Style = BorderStyleValues.Thick
            }, new RightBorder()
            {
                Style = BorderStyleValues.Thin
            }, new BottomBorder()
            {
                Style = BorderStyleValues.Thin
            });

            // BorderId 5: thin right and thin bottom.
            Border border6 = new Border(new RightBorder()
            {
                Style = BorderStyleValues.Thin
            }, new BottomBorder()
            {
                Style = BorderStyleValues.Thin
            });

            // This append order, not the variable names, decides the BorderId each format refers
            // to.
            borders1.Append(border2);
            borders1.Append(border1);
            borders1.Append(border3);
            borders1.Append(border4);
            borders1.Append(border5);
            borders1.Append(border6);

            // One master style format that every CellFormat below points back to through FormatId
            // 0.
            CellStyleFormats cellStyleFormats1 = new CellStyleFormats() { Count = (UInt32Value)1U };
            CellFormat cellFormat1 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)0U, FillId = (UInt32Value)0U, BorderId = (UInt32Value)0U };

            cellStyleFormats1.Append(cellFormat1);

            CellFormats cellFormats1 = new CellFormats() { Count = (UInt32Value)4U };

            // Index 0, used by all data cells written with style 0: font 0, fill 0 and BorderId 0,
            // which is the thin box of border2.
            CellFormat cellFormat2 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)0U, FillId = (UInt32Value)0U, BorderId = (UInt32Value)0U, FormatId = (UInt32Value)0U };

            // Index 1, the header style written by WriteColumns: bold font 1, fill 2 as chosen by
            // MainSheetTabColor, and BorderId 1, the four-sided thin border.
            CellFormat cellFormat3 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)1U, FillId = (UInt32Value)2U, BorderId = (UInt32Value)1U, FormatId = (UInt32Value)0U, ApplyFill = true, ApplyBorder = true };

            // Index 2: default font on fill 3, which is chosen by ReportSheetTabColor, with
            // BorderId 0.
            CellFormat cellFormat4 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)0U, FillId = (UInt32Value)3U, BorderId = (UInt32Value)0U, FormatId = (UInt32Value)0U, ApplyFill = true };

            // Index 3 onward pair the other fonts with various borders. Formats that set no FillId
            // carry no fill reference of their own.
            CellFormat cellFormat5 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)2U, BorderId = (UInt32Value)0U, FormatId = (UInt32Value)0U, ApplyFill = true };

            CellFormat cellFormat6 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)3U, BorderId = (UInt32Value)0U, FormatId = (UInt32Value)0U, ApplyFill = true };

            CellFormat cellFormat7 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)4U, BorderId = (UInt32Value)0U, FormatId = (UInt32Value)0U, ApplyFill = true };

            CellFormat cellFormat8 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)6U, BorderId = (UInt32Value)0U, FormatId = (UInt32Value)0U, ApplyFill = true };

            CellFormat cellFormat9 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)2U, BorderId = (UInt32Value)5U, FormatId = (UInt32Value)0U, ApplyFill = true };

            CellFormat cellFormat10 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)0U, FillId = (UInt32Value)3U, BorderId = (UInt32Value)2U, FormatId = (UInt32Value)0U, ApplyFill = true };

            CellFormat cellFormat11 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)7U, FillId = (UInt32Value)0U, BorderId = (UInt32Value)0U, FormatId = (UInt32Value)0U, ApplyFill = true };

            CellFormat cellFormat12 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)0U, BorderId = (UInt32Value)5U, FormatId = (UInt32Value)0U, ApplyFill = true };

            CellFormat cellFormat13 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)0U, FillId = (UInt32Value)3U, BorderId = (UInt32Value)4U, FormatId = (UInt32Value)0U, ApplyFill = true };

            CellFormat cellFormat14 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)2U, FillId = (UInt32Value)0U, BorderId = (UInt32Value)3U, FormatId = (UInt32Value)0U, ApplyFill = true };

            // Index 13, the only format that sets ApplyFont; it uses font 8.
            CellFormat cellFormat15 = new CellFormat() { NumberFormatId = (UInt32Value)0U, FontId = (UInt32Value)8U, FillId = (UInt32Value)0U, BorderId = (UInt32Value)0U, FormatId = (UInt32Value)0U, ApplyFont = true };

            // Append order gives the StyleIndex values, from cellFormat2 at 0 and cellFormat3 at 1
            // up to cellFormat15 at 13. This class writes only styles 0 and 1.
            cellFormats1.Append(cellFormat2);
            cellFormats1.Append(cellFormat3);
            cellFormats1.Append(cellFormat4);
            cellFormats1.Append(cellFormat5);
            cellFormats1.Append(cellFormat6);
            cellFormats1.Append(cellFormat7);
            cellFormats1.Append(cellFormat8);
            cellFormats1.Append(cellFormat9);
            cellFormats1.Append(cellFormat10);
            cellFormats1.Append(cellFormat11);
            cellFormats1.Append(cellFormat12);
            cellFormats1.Append(cellFormat13);
            cellFormats1.Append(cellFormat14);
            cellFormats1.Append(cellFormat15);

            CellStyles cellStyles1 = new CellStyles() { Count = (UInt32Value)1U };
            // The built-in Normal style links to master format 0.
            CellStyle cellStyle1 = new CellStyle() { Name = "Normal", FormatId = (UInt32Value)0U, BuiltinId = (UInt32Value)0U };

            cellStyles1.Append(cellStyle1);
            // No differential formats are defined, which is why the count is zero.
            DifferentialFormats differentialFormats1 = new DifferentialFormats() { Count = (UInt32Value)0U };
            TableStyles tableStyles1 = new TableStyles() { Count = (UInt32Value)0U, DefaultTableStyle = "TableStyleMedium2", DefaultPivotStyle = "PivotStyleMedium9" };

            StylesheetExtensionList stylesheetExtensionList1 = new StylesheetExtensionList();

            StylesheetExtension stylesheetExtension1 = new StylesheetExtension() { Uri = "{EB79DEF2-80B8-43e5-95BD-54CBDDF9020C}" };

            stylesheetExtensionList1.Append(stylesheetExtension1);

            // Children are appended in the order the stylesheet schema requires: fonts, fills,
            // borders, cellStyleXfs, cellXfs, cellStyles, dxfs, tableStyles, then extLst. A
            // different order makes the part invalid.
            styleSheet1.Append(fonts1);
            styleSheet1.Append(fills1);
            styleSheet1.Append(borders1);
            styleSheet1.Append(cellStyleFormats1);
            styleSheet1.Append(cellFormats1);
            styleSheet1.Append(cellStyles1);
            styleSheet1.Append(differentialFormats1);
            styleSheet1.Append(tableStyles1);
            styleSheet1.Append(stylesheetExtensionList1);
            return styleSheet1;
        }
    }
}
