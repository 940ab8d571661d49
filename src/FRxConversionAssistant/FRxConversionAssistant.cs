/*
 * Converts FRx report parts into workbook content and supplies grid workarounds for the conversion
 * assistant's forms. modHelper rewrites assistant calculation text by swapping known column names
 * for their column IDs, and patches DataGridView cell replacement and tooltips for Mono's
 * WinForms. Mediator hands a filter-node request to the first open frmMain. FRxToGenieConverter
 * writes mappings, row groups, calculated columns, a report definition and an optional reporting
 * tree file into a workbook, in that order. ProcessedRowFormat holds a row format's identifiers
 * with its list of converted rows.
 */
#pragma warning disable 1591

namespace FRxConversionAssistant {
    using System.Collections.Generic;
    using Sage.FRxDataObjects;
    using Sage.ReportObjects;
    using System.Linq;
    using Sage.FRxConversionAssistant.SupportingObjects;
    using System;
    using System.Windows.Forms;
    using Evdavia.NET.ReportTreeInterfaces;
    
    
    internal class modHelper {
        
        #region Internal Methods
        
        /// <summary>
        /// Splits the text at space, parentheses, + - / * and "." and looks each piece up by
        /// AssistantName, appending GenieColumnID on a match and the piece itself otherwise, with
        /// the delimiter copied after it. For "A+B" with only A mapped to C1: at "+" the token "A"
        /// becomes "C1" and "+" is appended; at the last index "B" is added to the empty token and
        /// kept, giving "C1+B". An empty input returns "". Since "." splits too, "1.5" is handled
        /// as "1", "." and "5".
        /// </summary>
        internal static string GetGenieCalculationFromAssistantCalculation(string assistantCalc, Sage.FRxConversionAssistant.SupportingObjects.ConversionAssistantGenieColumn[] genieColumns) {
            string toReturn = "";
            string tokenAnalysis = "";
            for (int i = 0; (i < assistantCalc.Length); i = (i + 1)) {
                string temp;
                bool foundIt;
                if (((assistantCalc[i].ToString() == " ") 
                            || (assistantCalc[i].ToString() == "(") 
                            || (assistantCalc[i].ToString() == ")") 
                            || (assistantCalc[i].ToString() == "+") 
                            || (assistantCalc[i].ToString() == "-") 
                            || (assistantCalc[i].ToString() == "/") 
                            || (assistantCalc[i].ToString() == "*") 
                            || (assistantCalc[i].ToString() == ".") 
                            || (i == (assistantCalc.Length - 1)))) {
                    temp = tokenAnalysis;
                    // At the last index a non-delimiter character has not yet been added to the
                    // token, so it is added here; a trailing delimiter is instead appended after
                    // the token below.
                    if (((assistantCalc[i].ToString() != " ") 
                                    && (assistantCalc[i].ToString() != "(") 
                                    && (assistantCalc[i].ToString() != ")") 
                                    && (assistantCalc[i].ToString() != "+") 
                                    && (assistantCalc[i].ToString() != "-") 
                                    && (assistantCalc[i].ToString() != "/") 
                                    && (assistantCalc[i].ToString() != "*") 
                                    && (assistantCalc[i].ToString() != ".") 
                                    && (i == (assistantCalc.Length - 1)))) {
                        temp = (temp + assistantCalc[i].ToString());
                    }
                    foundIt = false;
                    // There is no break, so every column with a matching AssistantName appends its
                    // ID, and two matches put both IDs side by side.
                    foreach (ConversionAssistantGenieColumn genieColumn in genieColumns) {
                        if ((genieColumn.AssistantName == temp)) {
                            foundIt = true;
                            toReturn = (toReturn + genieColumn.GenieColumnID);
                        }
                    }
                    if ((foundIt == false)) {
                        toReturn = (toReturn + temp);
                    }
                    if (((assistantCalc[i].ToString() == " ") 
                                    || (assistantCalc[i].ToString() == "(") 
                                    || (assistantCalc[i].ToString() == ")") 
                                    || (assistantCalc[i].ToString() == "+") 
                                    || (assistantCalc[i].ToString() == "-") 
                                    || (assistantCalc[i].ToString() == "/") 
                                    || (assistantCalc[i].ToString() == "*") 
                                    || (assistantCalc[i].ToString() == "."))) {
                        toReturn = (toReturn + assistantCalc[i].ToString());
                    }
                    tokenAnalysis = "";
                    continue;
                }
                tokenAnalysis = (tokenAnalysis + assistantCalc[i].ToString());
            }
            return toReturn;
        }
        
        /// <summary>
        /// Puts the cell in place of the row's cell at the index. Mono's WinForms inserts a cell
        /// set through the indexer, so the cell it pushed along is removed.
        /// </summary>
        internal static void SetCell(DataGridViewRow row, int index, DataGridViewCell cell) {
            // The count is taken before assigning so growth shows an insertion; with 3 cells and
            // index 1, a count of 4 means the displaced cell now sits at 2 and is removed.
            int count = row.Cells.Count;
            row.Cells[index] = cell;
            if ((row.Cells.Count > count)) {
                row.Cells.RemoveAt((index + 1));
            }
        }
        
        /// <summary>
        /// Shows the tooltip text of the cell under the mouse in a tooltip of the grid's own, in
        /// place of the grid's cell tooltips: Mono's WinForms shows those only for error texts.
        /// </summary>
        internal static void ShowCellToolTips(DataGridView grid) {
            // One ToolTip is shared by both handlers through the lambdas' captures; each call
            // attaches a further pair of handlers to the grid.
            ToolTip tip = new ToolTip();
            grid.ShowCellToolTips = false;
            grid.CellMouseEnter += (sender, e) => {
                // Negative indices mean header cells, which are skipped, as are cells with no
                // tooltip text.
                if (((e.RowIndex >= 0) && (e.ColumnIndex >= 0) && !string.IsNullOrEmpty(grid[e.ColumnIndex, e.RowIndex].ToolTipText))) {
                    // The screen cursor position, moved 20 pixels down, is converted to grid
                    // client coordinates so the tip appears just below the pointer.
                    tip.Show(grid[e.ColumnIndex, e.RowIndex].ToolTipText, grid, grid.PointToClient((Cursor.Position + new System.Drawing.Size(0, 20))));
                }
            };
            grid.CellMouseLeave += (sender, e) => tip.Hide(grid);
        }
        #endregion
    }
    
    internal class Mediator {
        
        #region Public Methods
        
        /// <summary>
        /// Returns null when no frmMain is open; otherwise the first open frmMain computes the
        /// nodes.
        /// </summary>
        public static List<ReportTreeEntity> GetNodesToUseForFilter(bool norollup, RawTreeDetail frxtreenode) {
            var frms = Application.OpenForms.OfType<frmMain>();
            if ((frms.Count() == 0)) {
                return null;
            }
            var fr = frms.First();
            return fr.GetNodesToUseForFilter(norollup, frxtreenode);
        }
        #endregion
    }
}
namespace FRxConversionAssistant {
    using System.Collections.Generic;
    using Sage.FRxDataObjects;
    using Sage.ReportObjects;
    using System.Linq;
    using Sage.FRxConversionAssistant.SupportingObjects;
    using System;
    using System.Windows.Forms;
    using Sage.FRxConversionAssistant.Helper;
    using Evdavia.NET.ReportTreeInterfaces;
    
    
    internal class FRxToGenieConverter {
        
        #region Public Constructors
        
        public FRxToGenieConverter() {
        }
        #endregion
        
        #region Public Methods
        
        /// <summary>
        /// Writes the conversion of the pages' catalog into the workbook: the account mappings,
        /// the row groups grouped by the mapped-to column, the calculated columns (replacing those
        /// of the same name), the report definition and, beside the workbook's metadata, the
        /// reporting tree that the report names.
        /// </summary>
        public void Convert(object book, string mapFromColumnName, string mapToColumnName, string reportName, ucRowFormat rowFormat, ucColumnLayout columnLayout, ucReportingTree reportingTree) {
            // Mappings are written first, as the later row group set groups by the mapped-to
            // column they create.
            new MappingHelper().SetMappings(book, mapFromColumnName, mapToColumnName, rowFormat.GetGenieMappings());
            
            // Reads the first worksheet's name through late-bound calls, as the book is only known
            // as an object; all later sets are built on that sheet.
            string dataSheetName = (string)Microsoft.VisualBasic.Interaction.CallByName(Microsoft.VisualBasic.Interaction.CallByName(book, "Worksheets", Microsoft.VisualBasic.CallType.Get, 1), "Name", Microsoft.VisualBasic.CallType.Get);
            Evdavia.XLBI.RowGroupSet groups = rowFormat.GetGenieRowGroupSet();
            // The mapped-to column is made by the mappings later, so the set is not read from it.
            Evdavia.XLBI.RowGroupSet bookGroups = new Evdavia.XLBI.RowGroupSet(book, dataSheetName);
            bookGroups.GroupByColumn = mapToColumnName;
            // The set's ID is its BaseID joined to the grouping column name with "|".
            bookGroups.ID = bookGroups.BaseID + "|" + mapToColumnName;
            bookGroups.DataGroups = groups.DataGroups;
            bookGroups.CalcGroups = groups.CalcGroups;
            bookGroups.Save();
            
            Evdavia.XLBI.ColumnSet columnSet = new Evdavia.XLBI.ColumnSet(book, dataSheetName);
            foreach (Evdavia.XLBI.CalcColumn column in columnLayout.GetGenieCalculatedColumns()) {
                // Any existing calculated column of the same name is deleted before the new one is
                // added, so the new column replaces it.
                foreach (Evdavia.XLBI.CalcColumn earlier in columnSet.CalcColumns.Where(c => c.Name == column.Name)) {
                    columnSet.DeleteCalcColumn(earlier);
                }
                columnSet.AddCalculatedColumn(column);
            }
            columnSet.Save();
            
            // The report is filled with the left, measure and custom group order columns taken
            // from the two layout controls.
            Evdavia.XLBI.ReportDefinition report = new Evdavia.XLBI.ReportManager(book).GetNewReport(reportName);
            report.LeftColumns = columnLayout.GetGenieLeftColumns().ToArray();
            report.MeasureColumns = columnLayout.GetGenieMeasureColumns().ToArray();
            report.CustomGroupOrderItems = rowFormat.GetGenieReportRows().ToArray();
            ReportTreeEntity tree = reportingTree.GetGenieTreeRoot();
            // With no tree root, the report keeps no reporting tree name and no tree file is
            // written.
            if ((tree != null)) {
                // The file name is the tree's name plus ".xml"; it is joined directly to the
                // workbook's reporting trees path with no separator added.
                report.ReportingTreeName = tree.Name + ".xml";
                tree.Save(new WorkbookHelper().GetReportingTreesPath(book) + report.ReportingTreeName);
            }
            // Saved last, so the reporting tree name set above is included in the stored report.
            report.SaveToWorkbook(book);
        }
        #endregion
    }
}
namespace FRxConversionAssistant {
    using System.Collections.Generic;
    using Sage.FRxDataObjects;
    using Sage.ReportObjects;
    using System.Linq;
    using Sage.FRxConversionAssistant.SupportingObjects;
    using System;
    using System.Windows.Forms;
    using Sage.FRxConversionAssistant.Helper;
    
    
    /// <summary>
    /// Carries the FRx database, row format ID and name along with the rows converted from that row
    /// format.
    /// </summary>
    public class ProcessedRowFormat {
        
        /// <summary>
        /// Starts as an empty list; the ProcessedRows setter can replace it with any list,
        /// including null.
        /// </summary>
        private List<ProcessedRowFormatItem> _converteditems;
        
        #region Public Constructors
        
        public ProcessedRowFormat() {
            this._converteditems = new List<ProcessedRowFormatItem>();
        }
        #endregion
        
        #region Public Properties
        
        public string FRxDB {
            get;
            set;
        }
        
        public string RowFormatID {
            get;
            set;
        }
        
        public string RowFormatName {
            get;
            set;
        }
        
        public List<ProcessedRowFormatItem> ProcessedRows {
            get {
                return this._converteditems;
            }
            set {
                this._converteditems = value;
            }
        }
        #endregion
    }
}
