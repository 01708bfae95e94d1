/*
 * Wraps one Open XML spreadsheet package at a fixed path. CreateDocument starts a new workbook and
 * OpenDocument reopens an existing one for editing, and both set MainWorkbookPart for other code
 * in the assembly to fill. One of them must run before MainWorkbookPart is used, and SaveAndClose
 * ends the session.
 */
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using Diagnostics2;

namespace Core.FileWriter
{
    public class XlsxFile
    {
        private string filePath;
        private SpreadsheetDocument xlDocument;
        internal WorkbookPart MainWorkbookPart;
        /// <summary>
        /// Sheet ids in a workbook start at 1, and this class never advances the counter.
        /// </summary>
        internal uint NextSheetId = 1;

        public XlsxFile(string filePath)
        {
            this.filePath = filePath;
        }

        internal void CreateDocument()
        {
            try
            {
                xlDocument = SpreadsheetDocument.Create(filePath, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook, true);

                MainWorkbookPart = xlDocument.AddWorkbookPart();
                // A freshly created package has no workbook root, so an empty Workbook is attached
                // here.
                MainWorkbookPart.Workbook = new Workbook();
            }
            catch (Exception ex)
            {
                // Errors are logged and then passed on to the caller.
                ErrorLogger.CreateInstance().WriteError(Guid.Empty, "XlsxFile", "CreateDocument", ex.Message);
                throw;
            }
        }

        internal void OpenDocument()
        {
            try
            {
                xlDocument = SpreadsheetDocument.Open(filePath, true);

                MainWorkbookPart = xlDocument.WorkbookPart;
            }
            catch (Exception ex)
            {
                ErrorLogger.CreateInstance().WriteError(Guid.NewGuid(), "XlsxFile", "OpenDocument", ex.Message);
                throw;
            }
        }

        internal void SaveAndClose()
        {
            if (xlDocument != null)
            {
                // The workbook is saved explicitly, and Dispose then flushes and closes the
                // package file.
                xlDocument.WorkbookPart.Workbook.Save();
                xlDocument.Dispose();
            }
        }

        public string FilePath { get { return this.filePath; } }
    }
}
