/*
 * Turns a stored operator id into SQL operator text and a readable description. The enum names the
 * ids 1 to 22 so SQLStatement can test them by name, and each id maps to one text in each switch.
 * Texts with <<PARAM>> placeholders mark where SQLStatement.GetOperatorWithValue puts the value
 * and which % wildcards go around it. Other texts are written, as they stand, before the value.
 */
namespace Evdavia.NET.Metadata
{
    class SQLOperator
    {
        /// <summary>
        /// Values must stay in step with the case labels in both switches and with the operator_id
        /// values read from report_entity.
        /// </summary>
        public enum Operators
        {
            EqualTo = 1,
            GreaterThan=2,
            LessThan=3,
            LessThanOrEqualTo=4,
            GreaterThanOrEqualTo=5,
            IsLike=6,
            NotEqualTo=7, 
            BeginsWith=8,
            EndsWith=9, 
            Contains=10, 
            DoesNotBeginWith=11,
            DoesNotEndWith=12,
            DoesNotContain=13,
            IsNull = 14,
            IsNotNull=15,
            IsNotLike=16,
            In=17,
            NotIn=18,
            /// <summary>
            /// InSubQuery and NotInSubQuery share the In and Not In texts. Only
            /// GetOperatorWithValue tells them apart: it splits commas into quoted items for 17 and
            /// 18, but not for 19 and 20.
            /// </summary>
            InSubQuery=19,
            NotInSubQuery=20,
            InParallelQuery=21, 
            NotInParallelQuery=22
            
        }

        /// <summary>
        /// Holds only the id and checks nothing, so any int is accepted and unknown ids fall to the
        /// default case.
        /// </summary>
        internal SQLOperator(int operatorID)
       {
           _operatorid = operatorID;
       }

       public int OperatorID
       {
           get
           {
              return _operatorid;
           }
       }

       /// <summary>
       /// For example, 10 gives Like &lt;&lt;%PARAM%&gt;&gt;, which GetOperatorWithValue turns into
       /// Like '%x%' for the prepared value 'x'. Ids 6 and 16 are plain Like and Not Like;
       /// SQLStatement first appends % to their value, so they match values that begin with it.
       /// </summary>
       public string Operator
       {
           get
           {
                switch (OperatorID)
                {
                    case 1:
                        return "=";
                    case 2:
                        return ">";
                    case 3:
                        return "<";
                    case 4:
                        return "<=";
                    case 5:
                        return ">=";
                    case 6:
                        return "Like";
                    case 7:
                        return "<>";
                    case 8:
                        return "Like <<PARAM%>>";
                    case 9:
                        return "Like <<%PARAM>>" ;
                    case 10:
                        return "Like <<%PARAM%>>";
                    case 11:
                        return "Not Like <<PARAM%>>" ;
                    case 12: 
                        return "Not Like <<%PARAM>>";
                    case 13: 
                        return "Not Like <<%PARAM%>>";
                    case 14: 
                        return "Is Null";
                    case 15: 
                        return "Is Not Null";
                    case 16: 
                        return "Not Like";
                    case 17:
                        return "In";
                    case 18:
                        return "Not In";
                    case 19:
                        return "In";
                    case 20:
                        return "Not In";
                    case 21:
                        return "In Parallel Query <<PQ>>";
                    case 22:
                        return "Not In Parallel Query <<PQ>>";
                    // Ids outside 1 to 22, including 0, give UNKNOWN OPERATOR.
                    default : 
                    return "UNKNOWN OPERATOR";
                }
           }
       }

       /// <summary>
       /// Uses the same ids as Operator; for ids 14 to 22 the descriptions are the same as
       /// Operator's texts.
       /// </summary>
       public string OperatorDescription
       {
           get
           {
                switch (OperatorID)
                {
                    case 1 :
                        return "Equal To";
                    case 2: 
                        return "Greater Than";
                    case 3:
                        return "Less Than";
                    case 4:
                        return "Less Than Or Equal To";
                    case 5:
                        return "Greater Than Or Equal To";
                    case 6:
                        return "Like";
                    case 7:
                        return "Not Equal To";
                    case 8: 
                        return "Begins With";
                    case 9: 
                        return "Ends With";
                    case 10: 
                        return "Contains";
                    case 11: 
                        return "Does Not Begin With";
                    case 12: 
                        return "Does Not End With";
                    case 13: 
                        return "Does Not Contain";
                    case 14:
                        return "Is Null";
                    case 15: 
                        return "Is Not Null";
                    case 16: 
                       return "Not Like";
                    case 17:
                        return "In";
                    case 18:
                        return "Not In";
                    case 19:
                        return "In";
                    case 20:
                        return "Not In";
                    case 21:
                        return "In Parallel Query <<PQ>>";
                    case 22:
                        return "Not In Parallel Query <<PQ>>";
                    default : 
                    return "UNKNOWN OPERATOR";
                }
           }
       }

        private int _operatorid;
    }
}
