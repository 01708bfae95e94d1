namespace Core.Utilities
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text;
    using Diagnostics2;

    /// <summary>
    /// Yet Another CSV File parser.
    ///
    /// This one handles quoted strings with commas and Excel quotes.
    /// </summary>
    public class DelimitedTextFileParser : IDisposable
    {
        private readonly StreamReader _fileReader;
        private readonly List<string> _fileColumns; // this is the actual query view columns

        private const char Comma = ',';

        private ParserState _state;

        public List<string> Columns => _fileColumns;
        public ParserState State => _state;

        /// <summary>
        /// The file is opened here, so a missing path throws from the constructor.
        /// </summary>
        public DelimitedTextFileParser(string path)
        {
            _fileReader = new StreamReader(path);
            _fileColumns = new List<string>();
        }

        /// <summary>
        /// Must be called before reading rows. A blank first line marks the parser Faulted, and
        /// every later ReadAndParseLine call returns false.
        /// </summary>
        public bool Open()
        {
            var header = _fileReader.ReadLine();
            if (string.IsNullOrWhiteSpace(header))
            {
                _state = ParserState.Faulted;
                return false;
            }

            BuildFileColumns(header);
            _state = ParserState.Open;
            return true;
        }

        /// <summary>
        /// Returns true for each consumed data line. When action is null the line is consumed
        /// without being split.
        /// </summary>
        public bool ReadAndParseLine(Action<string, string> action = null)
        {
            // the parser looks for the query column name. when it encounters one
            // and it has an action (lambda hookup) installed then the action is
            // invoked with the column name and column value.
            var queryColumnsCount = _fileColumns.Count;

            if (_state == ParserState.Faulted)
            {
                return false;
            }            

            try
            {
                // EOF?
                if (_fileReader.EndOfStream)
                {
                    _state = ParserState.EndOfFile;
                    return false;
                }

                var columnData = _fileReader.ReadLine();

                // A blank line returns false without changing State, so a loop that runs while
                // this returns true stops here even before end of file.
                if (string.IsNullOrWhiteSpace(columnData)) return false;

                // today all columns are wrapped in quotes...still we want this to be
                // robust in case we roll out non-quoted data blocks as columns
                if(action != null)
                {
                    var fileColumns = Split(columnData);
                    var fileColumnCount = fileColumns.Count();

                    for (var index = 0; index < queryColumnsCount; index++)
                    {
                        var queryField = _fileColumns[index];
                        // A row shorter than the header passes empty strings for its missing
                        // trailing columns. Fields beyond the header count are ignored.
                        var fileField = index >= fileColumnCount ? string.Empty : fileColumns[index] ?? string.Empty;
                        action.Invoke(queryField, fileField);
                    }
                }

                return true;
            }
            catch (Exception e)
            {
                _state = ParserState.Faulted;
                ErrorLogger.GetInstance().WriteError(Guid.NewGuid(), "DelimitedTextFileParser", "ReadAndParseLine", "Faulted", e.Message);
            }

            return false;
        }

        /// <summary>
        /// Parse a comma-delimited string into an array of strings.
        ///
        /// This method compensates for embedded commas and dual quotes.
        /// </summary>
        /// <param name="entry">String to parse into columns</param>
        /// <returns>Array of strings: one for each comma-delimited entry</returns>
        public static string[] Split(string entry)
        {
            var sourceEntryData = entry.Trim();

            var inQuotes = false;
            var splitNow = false;

            //The list of split fields. 
            var columnList = new List<string>();

            //Builds the column records and then add to the list
            var columnData = new StringBuilder();
            var srcLength = sourceEntryData.Length;
            var loopIndex = 0;
            for (var uOffset = 0; uOffset < srcLength; uOffset++)
            {
                loopIndex++;
                var nextChar = sourceEntryData[uOffset];

                // A doubled quote inside quotes becomes one literal quote: "a""b" yields a"b. The
                // pair is appended as a single quote and both of its characters are consumed.
                if (nextChar == '"')
                {
                    //Check if this is a double quotation
                    //this is to add a double quotation to the split field. Windows insert a double
                    //double quotation if a " is found within the field
                    if (inQuotes && uOffset < srcLength - 1 && sourceEntryData[uOffset + 1] == nextChar)
                    {
                        columnData.Append(nextChar);
                        uOffset++;
                        loopIndex++;
                    }
                    else
                    {
                        inQuotes = !inQuotes;
                    }
                }
                else if (nextChar == Comma)
                {
                    //Comma defines the end of a field to not within quotes
                    if (!inQuotes)
                    {
                        splitNow = true;
                    }
                    else
                    {
                        //add the comma to the field if the comma is within quotes
                        columnData.Append(nextChar);
                    }
                }
                else
                {
                    columnData.Append(nextChar);
                }

                //Add the field to the list 
                if (splitNow || loopIndex == srcLength)
                {
                    columnList.Add(columnData.ToString().Trim());
                    columnData.Clear();
                    splitNow = false;
                }
            }

            return columnList.ToArray();
        }

        public void Dispose()
        {
            _fileReader.Dispose();
        }

        private void BuildFileColumns(string header)
        {
            // The header is split with no quote handling and empty entries kept, so "a,,b" gives
            // three columns and quote characters stay in the names.
            var allColumns = header.Split(new[] { Comma });
            _fileColumns.AddRange(allColumns);
        }
    }
}
