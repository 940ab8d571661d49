/*
 * Builds a report's SQL text from its metadata in one pass in the constructor, and exposes each
 * clause and the joined statement as properties. Columns come from report_entity rows of type 2
 * and the FROM source from the type 1 container. WHERE terms come from report.Filters and then
 * report.Parameters, and HAVING terms from report.AggregateFilters; GROUP BY is added only when
 * there are aggregate filters. Values go through the report's Connection to be delimited and
 * prepared, and GetOperatorWithValue places each value after its operator. A union report gets
 * empty strings for every clause.
 */
using System;
using System.Linq;
using System.Data;

namespace Evdavia.NET.Metadata
{
    public class SQLStatement : MetadataBase
    {
        public SQLStatement(Report report)
            : base(report.SVDConnectionString)
        {
            _report = report;

            // Union reports are not built here, so every clause, and therefore ToString, is empty.
            if (report.IsUnionReport)
            {
                this.SELECTClause = "";
                this.FROMClause = "";
                this.WHEREClause = "";
                this.GROUPBYClause = "";
                this.HAVINGClause = "";
                this.ORDERBYClause = "";
                this.FullStatement = "";
            }
            else
            {
                string strSELECTClause = "";
                string strSELECTClause_withoutraw = "";
                string strFROMClause = "";
                string strWHEREClause = "";
                string strGROUPBYClause = "";
                string strHAVINGClause = "";
                string strSQL = "";


                //extract and generate sql statement from the report entity fields (the columns of the report)
                strSQL = "select report_entity.name, expression.source, expression.is_raw_field, expression.adType from report_entity inner join expression on expression.id = report_entity.entity_id where report_id = " + report.ID + " and report_entity_type_id = 2 order by sequence_id";
                // Columns follow sequence_id order, and each column after the first goes on its
                // own line after a comma.
                DataTable reportfields = _GData.GetDataTable(strSQL);
                foreach (DataRow dr in reportfields.Rows)
                {
                    if (strSELECTClause != "")
                    {
                        strSELECTClause += ",\r\n";
                    }
                    // Code 2 marks an Excel expression. Its source, with a leading =, is handed to
                    // the connection to be delimited as a string value, so the column is a
                    // constant in the SELECT list. The cast needs is_raw_field to be an Int32
                    // column.
                    if ((int)dr["is_raw_field"] == 2)
                    {
                        strSELECTClause += report.Connection.GetStringValueDelimited("=" + dr["source"].ToString());

                    }
                    else
                    {
                        strSELECTClause += dr["source"].ToString();
                        // The GROUP BY list leaves out the Excel expressions, which are constants.
                        strSELECTClause_withoutraw += (strSELECTClause_withoutraw != "" ? ",\r\n" : "") + dr["source"].ToString();

                    }
                }


                strSELECTClause = "SELECT \r\n" + strSELECTClause;


                //extract the base container (table / view)
                strSQL = "select [container].source," +

                "       [container].is_join," +

                "        connection_type.format," +

                "        connection_info.server," +

                "        connection_info.[catalog]," +

                "        connection_info.uid," +

                "        connection_info.pwd," +

                "        [container].connection_info_id," +

                "        entity_id as containerid from ((report_entity" +

                " inner join [container]" +

                "         on [container].id = report_entity.entity_id)" +

                "       inner join connection_info" +

                "         on connection_info.id = [container].connection_info_id)" +

                "       inner join connection_type" +

                "         on connection_type.id = connection_info.connection_type_id" +

                "  where report_id = " + report.ID + " and report_entity_type_id = 1";


                // The report must have a container entity, because Rows[0] throws on an empty
                // result; only the first row is used.
                DataTable baseContainer = _GData.GetDataTable(strSQL);

                strFROMClause = "FROM ";
                // is_join 3 marks a graphical join, whose source holds join lines that are turned
                // into a join expression. For every other code, the source text goes in as is,
                // whether it is a table, a view or a query.
                if (baseContainer.Rows[0]["is_join"].ToString() == "3")
                {
                    strFROMClause += GetGraphicalJoinSQL(baseContainer.Rows[0]["source"].ToString());
                }
                else
                {
                    strFROMClause += baseContainer.Rows[0]["source"].ToString();
                }




                //extract from report_entity, the where criteria (i.e. the search filter fields)
                string strFilterValue = "";

                // Each term's AND or OR comes from that term's own UseORLogic and goes before it,
                // so the first term's flag has no effect. For example, filter A followed by filter
                // B with OR gives A\r\nOR B.
                foreach (ReportFilter rf in report.Filters)
                {
                    if (strWHEREClause != "")
                    {
                        if (rf.UseORLogic)
                        {
                            strWHEREClause += "\r\nOR ";
                        }
                        else
                        {
                            strWHEREClause += "\r\nAND ";
                        }
                    }

                    if (rf.UseOpenBracket)
                    {
                        strWHEREClause += "(";
                    }

                    strFilterValue = rf.FilterValue;

                    // Like (6) and Not Like (16) get a trailing % before the value is prepared, so
                    // they act as begins-with tests.
                    switch (rf.OperatorID)
                    {
                        case (int)SQLOperator.Operators.IsLike: //'like X%
                            strFilterValue += "%";
                            break;
                        case (int)SQLOperator.Operators.IsNotLike: //'not like X%
                            strFilterValue += "%";
                            break;
                    }

                    // Only normal filters are prepared as values. A column-to-column filter
                    // already holds the other expression's source text from FilterValue, and that
                    // text goes in unchanged.
                    if (rf.FilterTypeID == 0)
                    {
                        strFilterValue = report.Connection.GetValueSQLStatementPrepared(strFilterValue, rf.FilterValueADODBDataType);
                    }


                    strWHEREClause += rf.FieldName + " " + GetOperatorWithValue(rf.Operator, strFilterValue, rf.OperatorID) + "";


                    // A close bracket with no open bracket on the same term wraps everything built
                    // so far. For example, term A followed by term B with only a close bracket
                    // gives (A\r\nAND B ).
                    if (rf.UseCloseBracket)
                    {
                        if (!rf.UseOpenBracket)
                        {
                            strWHEREClause = "(" + strWHEREClause;
                        }
                        strWHEREClause += " )";
                    }
                }




                //add the report parameters to the where criteria
                string strParamValue = "";

                foreach (ReportParameter rp in report.Parameters)
                {
                    if (strWHEREClause != "")
                    {
                        if (rp.UseORLogic)
                        {
                            strWHEREClause += "\r\nOR ";
                        }
                        else
                        {
                            strWHEREClause += "\r\nAND ";
                        }
                    }

                    if (rp.UseOpenBracket)
                    {
                        strWHEREClause += "(";
                    }

                    // Parameters follow the same rules as filters, except that every value is
                    // prepared with the parameter's data type.
                    strParamValue = rp.Value;

                    switch (rp.OperatorID)
                    {
                        case (int)SQLOperator.Operators.IsLike: //'like X%
                            strParamValue += "%";
                            break;
                        case (int)SQLOperator.Operators.IsNotLike: //'not like X%
                            strParamValue += "%";
                            break;
                    }

                    strParamValue = report.Connection.GetValueSQLStatementPrepared(strParamValue, rp.FieldADODBDataType);

                    strWHEREClause += rp.FieldName + " " + GetOperatorWithValue(rp.Operator, strParamValue, rp.OperatorID) + "";


                    if (rp.UseCloseBracket)
                    {
                        if (!rp.UseOpenBracket)
                        {
                            strWHEREClause = "(" + strWHEREClause;
                        }
                        strWHEREClause += " )";
                    }
                }

                if (strWHEREClause != "")
                {
                    // The combined filter and parameter terms get one outer pair of brackets, so
                    // the whole WHERE text stands as a single bracketed condition.
                    strWHEREClause = "\r\nWHERE \r\n(" + strWHEREClause + "\r\n)";
                }





                //extract from report_entity, the having criteria (i.e. the aggregate filter fields)
                string strAggregateFilterValue = "";

                foreach (ReportAggregateFilter raf in report.AggregateFilters)
                {
                    if (strHAVINGClause != "")
                    {
                        if (raf.UseORLogic)
                        {
                            strHAVINGClause += "\r\nOR ";
                        }
                        else
                        {
                            strHAVINGClause += "\r\nAND ";
                        }
                    }

                    if (raf.UseOpenBracket)
                    {
                        strHAVINGClause += "(";
                    }

                    strAggregateFilterValue = raf.FilterValue;

                    switch (raf.OperatorID)
                    {
                        case (int)SQLOperator.Operators.IsLike: //'like X%
                            strAggregateFilterValue += "%";
                            break;
                        case (int)SQLOperator.Operators.IsNotLike: //'not like X%
                            strAggregateFilterValue += "%";
                            break;
                    }

                    if (raf.FilterTypeID == 0)
                    {
                        strAggregateFilterValue = report.Connection.GetValueSQLStatementPrepared(strAggregateFilterValue, raf.FilterValueADODBDataType);
                    }

                    // Each term applies the aggregate to the expression source. For example,
                    // AggregatorID 4 on price, with operator 2 and prepared value 10, gives
                    // AVG(price) > 10.
                    strHAVINGClause += raf.AggregatorType + "(" + raf.FieldName + ") " + GetOperatorWithValue(raf.Operator, strAggregateFilterValue, raf.OperatorID) + "";


                    if (raf.UseCloseBracket)
                    {
                        if (!raf.UseOpenBracket)
                        {
                            strHAVINGClause = "(" + strHAVINGClause;
                        }
                        strHAVINGClause += " )";
                    }
                }

                if (strHAVINGClause != "")
                {
                    strHAVINGClause = "\r\nHAVING \r\n(" + strHAVINGClause + "\r\n)";
                }




                //extract the group by statement (uses the select list)
                if (report.AggregateFilters.Count > 0 && strSELECTClause_withoutraw != "")
                {
                    // GROUP BY repeats the non-Excel columns of the SELECT list, and is added only
                    // when aggregate filters exist. If all the columns are Excel expressions,
                    // there is nothing to group by and the clause stays empty.
                    strGROUPBYClause = "\r\nGROUP BY\r\n" + strSELECTClause_withoutraw;
                }

                this.SELECTClause = strSELECTClause;
                this.FROMClause = strFROMClause;
                this.WHEREClause = strWHEREClause;
                this.GROUPBYClause = strGROUPBYClause;
                this.HAVINGClause = strHAVINGClause;

                // WHERE, GROUP BY and HAVING each begin with their own line break, so they are
                // appended directly; ORDERBYClause is not part of this statement.
                this.FullStatement = strSELECTClause + "\r\n" + strFROMClause + strWHEREClause + strGROUPBYClause + strHAVINGClause;
            }


        }

        // The operator with its value: an In list in round brackets, the value put into a placeholder such
        // as <<%PARAM%>> (its % inside the quotes), and no value after Is Null or Is Not Null.
        private string GetOperatorWithValue(string op, string val, int operatorID)
        {
            string s = val;

            // For In and Not In, a quoted prepared list such as 'a,b' becomes 'a','b'. Unquoted
            // values, such as numbers, keep their commas as they are.
            if (s.StartsWith("'") && (operatorID == (int)SQLOperator.Operators.In || operatorID == (int)SQLOperator.Operators.NotIn))
            {
                s = s.Replace(",", "','");
            }

            // In, Not In and the two subquery forms are wrapped in round brackets, so 'a','b'
            // becomes ('a','b'). Is Null and Is Not Null return the operator alone and drop the
            // value.
            switch (operatorID)
            {
                case (int)SQLOperator.Operators.In:
                    s = "(" + s + ")";
                    break;
                case (int)SQLOperator.Operators.InSubQuery:
                    s = "(" + s + ")";
                    break;
                case (int)SQLOperator.Operators.NotIn:
                    s = "(" + s + ")";
                    break;
                case (int)SQLOperator.Operators.NotInSubQuery:
                    s = "(" + s + ")";
                    break;
                case (int)SQLOperator.Operators.IsNull:
                case (int)SQLOperator.Operators.IsNotNull:
                    return op;
            }

            if (op.Contains("PARAM"))
            {
                // Splitting on " <<", "PARAM" and ">>" yields the operator word, the text before
                // the value and the text after it; for Like <<%PARAM%>> these are Like, % and %.
                // The suffix is inserted first, before any closing quote, while s.Length still
                // measures the unchanged value. The prefix then goes after any opening quote, so
                // 'x' becomes '%x%', and an unquoted value gets the wildcards at its ends.
                string[] parts = op.Split(new string[] { " <<", "PARAM", ">>" }, StringSplitOptions.None);
                int quote = s.StartsWith("'") ? 1 : 0;
                return parts[0] + " " + s.Insert(s.Length - quote, parts[2]).Insert(quote, parts[1]);
            }
            // Operators without a placeholder, including the parallel-query texts, are followed by
            // a space and then the value.
            return op + " " + s;
        }


        /// <summary>
        /// Turns stored join lines into a nested join expression. Lines are split on CRLF and
        /// fields on :&lt;:&gt;:. Fields 1 to 4 are the source table, source column, destination
        /// table and destination column, and field 7 is the join type. Each line therefore needs at
        /// least eight fields, and field 7 must be an integer.
        /// </summary>
        private string GetGraphicalJoinSQL(string graphicalJoinData)
        {
            string strSQL = "";

            String[] allLines, lineParts;
            string source_table, source_column, dest_table, dest_column;
            int joinType;
            string joinText;

            allLines = graphicalJoinData.Split(new string[] { "\r\n" }, StringSplitOptions.None);
            var previousDestTable = "";
            foreach (String aLine in allLines)
            {
                lineParts = aLine.Split(new string[] { ":<:>:" }, StringSplitOptions.None);

                source_table = lineParts[1];
                source_column = lineParts[2];
                dest_table = lineParts[3];
                dest_column = lineParts[4];
                joinType = int.Parse(lineParts[7]);

                joinText = "";
                // Types 1 to 3 map to INNER, LEFT and FULL OUTER JOIN; any other code leaves the
                // join word empty.
                switch (joinType)
                {
                    case 1:
                        joinText = "INNER JOIN";
                        break;
                    case 2:
                        joinText = "LEFT JOIN";
                        break;
                    case 3:
                        joinText = "FULL OUTER JOIN";
                        break;
                }

                // A line with the same destination table as the line before adds another AND
                // condition to that join's ON. Only the last destination is remembered, so a table
                // that appears again later starts a new join.
                if (dest_table == previousDestTable)
                {
                    strSQL += string.Format(" AND {0}.{1} = {2}.{3}", _report.Connection.GetTableNameDelimited(source_table), _report.Connection.GetFieldNameDelimited(source_column), _report.Connection.GetTableNameDelimited(dest_table), _report.Connection.GetFieldNameDelimited(dest_column));
                }
                else
                {
                    // Before each new join after the first, the join built so far is put in
                    // brackets, nesting the joins. For example, A to B type 1 then B to C type 2
                    // gives (A INNER JOIN B ON A.a = B.b) LEFT JOIN C ON B.c = C.d, with the names
                    // delimited by the connection.
                    if (strSQL != "")
                    {
                        strSQL = "(" + strSQL + ")";
                    }

                    // The first line starts the expression with its source table; later lines add
                    // only their destination.
                    if (strSQL == "")
                    {
                        strSQL = _report.Connection.GetTableNameDelimited(source_table);
                    }

                    strSQL += string.Format("\r\n{0} {1}\r\n  ON {2}.{3} = {4}.{5}", joinText, _report.Connection.GetTableNameDelimited(dest_table), _report.Connection.GetTableNameDelimited(source_table), _report.Connection.GetFieldNameDelimited(source_column), _report.Connection.GetTableNameDelimited(dest_table), _report.Connection.GetFieldNameDelimited(dest_column));
                    previousDestTable = dest_table;
                }



            }

            return strSQL;
        }

        #region Properties
        public string SELECTClause { get; set; }
        public string FROMClause { get; set; }
        public string WHEREClause { get; set; }
        public string GROUPBYClause { get; set; }
        public string HAVINGClause { get; set; }
        public string ORDERBYClause { get; set; }
        public string FullStatement { get; set; }

        #endregion

        /// <summary>
        /// Returns an empty string for a union report.
        /// </summary>
        public override string  ToString()
        {
 	        return FullStatement;
        }

        #region DBTableName
        /// <summary>
        /// No table backs a generated statement, so the table name is empty.
        /// </summary>
        internal override string DBTableName
        {
            get { return ""; }
        }

        #endregion

        private Report _report;
    }
}
