/*
 * Base for metadata objects that hold a query result as a DataTable plus a row pointer, and copy
 * the current row into the subclass's attributed properties. A subclass constructor calls SetData
 * with either SQL or an existing row. MoveFirst, MoveNext and MovePrevious shift the pointer and
 * refill the properties. Update writes the updateable properties back to DBTableName, using the
 * primary-key property to pick the row. The GData used for queries can be shared through AppDomain
 * data.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;

namespace Evdavia.NET.Metadata
{
    public abstract class MetadataBase
    {
        /// <summary>
        /// _dt and _rowptr together form the cursor; whenever Count is above zero, _rowptr must
        /// index a row of _dt.
        /// </summary>
        private DataTable _dt;
        private int _rowptr;
        protected GData _GData;

        /// <summary>
        /// Reads the AppDomain flag UsePersistantSVDConnection. When the flag is true and a GData
        /// is already stored under PersistantSVDConnection, that object is reused; otherwise a new
        /// one is built from the connection string. Any newly built GData is stored under that key,
        /// so a later instance with the flag on picks up the most recent one.
        /// </summary>
        internal MetadataBase(string svdConnectionString)
        {
            bool usePersistantConnection = false;

            SVDConnectionString = svdConnectionString;

            if (AppDomain.CurrentDomain.GetData("UsePersistantSVDConnection") != null)
            {
                // The stored value must be a bool, or this cast throws.
                usePersistantConnection = (bool)AppDomain.CurrentDomain.GetData("UsePersistantSVDConnection");
            }

            if (usePersistantConnection)
            {
                if (AppDomain.CurrentDomain.GetData("PersistantSVDConnection") != null)
                {
                    _GData = AppDomain.CurrentDomain.GetData("PersistantSVDConnection") as GData;
                }
                else
                {
                    _GData = new GData(svdConnectionString);
                    AppDomain.CurrentDomain.SetData("PersistantSVDConnection", _GData);
                }
            }
            else
            {
                _GData = new GData(svdConnectionString);
                AppDomain.CurrentDomain.SetData("PersistantSVDConnection", _GData);
            }
        }

        #region DataHandling
        protected void SetData(string SQL, params object[] values)
        {
            // Replaces the table and refills the properties. The pointer is not reset here, so it
            // keeps its current value, which is 0 for a new object.
            _dt = _GData.GetDataTable(SQL, values);
            SetFieldValues();
        }

        protected void SetData(DataRow dr)
        {
            // Copies the row's whole table rather than the row alone, so this object can still
            // move to sibling rows. The pointer is set to the row's index in the source table, and
            // the copy keeps that index.
            _dt = dr.Table.Copy();
            _rowptr = dr.Table.Rows.IndexOf(dr);
            SetFieldValues();
        }

        /// <summary>
        /// Fills the properties from the current row by reflection; with no rows it returns early
        /// and the properties keep their defaults. Bool columns become true for any text other than
        /// "0", so -1 and 1 both read as true, and DBNull also reads as true because its text is
        /// empty. String columns take the text, so DBNull becomes an empty string. Values of other
        /// types are assigned as stored.
        /// </summary>
        private void SetFieldValues()
        {
            if (Count == 0) { return; }
            PropertyInfo[] props = this.GetType().GetProperties();
            MetaDataFieldAttribute mda;
            foreach (PropertyInfo pi in props)
            {
                foreach (object attr in pi.GetCustomAttributes(typeof(MetaDataFieldAttribute), true))
                {
                    // The exact type must match, so subclasses of the attribute are ignored.
                    if (attr.GetType() == typeof(MetaDataFieldAttribute))
                    {
                        mda = attr as MetaDataFieldAttribute;
                        if (mda.Type == typeof(bool))
                        {
                            pi.SetValue(this, _dt.Rows[_rowptr][mda.FieldName].ToString() != "0", null);
                        }
                        else if (mda.Type == typeof(string))
                        {
                            pi.SetValue(this, _dt.Rows[_rowptr][mda.FieldName].ToString(), null);
                        }
                        else
                        {
                            pi.SetValue(this, _dt.Rows[_rowptr][mda.FieldName], null);
                        }

                    }
                }
            }
        }

        public void MoveFirst()
        {
            _rowptr = 0;
            SetFieldValues();
        }

        public void MovePrevious()
        {
            if (_rowptr > 0)
            {
                _rowptr = _rowptr - 1;
                SetFieldValues();
            }
        }

        public void MoveNext()
        {
            // At the last row this does nothing, which is why loops over rows test IsLast before
            // calling it.
            if (_rowptr < _dt.Rows.Count-1)
            {
                _rowptr = _rowptr + 1;
                SetFieldValues();
            }
        }

        /// <summary>
        /// Returns false when there are no rows, because Count - 1 is then -1 and the pointer is
        /// never negative.
        /// </summary>
        public bool IsLast
        {
            get { return (Count - 1) == _rowptr; }
        }

        /// <summary>One object per row of a multi-row object, each made by copy at that row.</summary>
        internal static List<T> EachRow<T>(T rows, Func<T, T> copy) where T : MetadataBase
        {
            // copy is called once per row, with rows positioned on that row; the loop leaves the
            // cursor of rows on its last row.
            var list = new List<T>();
            if (rows.Count > 0)
            {
                rows.MoveFirst();
                while (true)
                {
                    list.Add(copy(rows));
                    if (rows.IsLast)
                    {
                        break;
                    }
                    rows.MoveNext();
                }
            }
            return list;
        }

        #endregion


        #region Properties
        internal string SVDConnectionString { get; set; }
        protected string MySQLQuery { get; set; }
        internal int Count 
        {
            get { return _dt.Rows.Count; }
        }

        /// <summary>
        /// Returns the current row of this object's own table, so a child built from it copies that
        /// table.
        /// </summary>
        internal DataRow DataRow
        {
            get
            {
                return _dt.Rows[_rowptr];
            }
        }
        
        
        #endregion

        #region Updaters
        /// <summary>
        /// Builds one UPDATE statement from the current property values. Only Updateable columns
        /// are set, and the WHERE uses the primary-key column, quoting string keys and doubling any
        /// quotes inside them. Bools are written as -1 or 0, which SetFieldValues reads back as
        /// true and false, and dates as dd-MMM-yyyy text. For example, a Container with ID 7 and
        /// Name O'Hara gets [name] = 'O''Hara' in its set list and ends with where [id] = 7.
        /// </summary>
        public void Update()
        {
            if (Count == 0) { return; }

            string updateSQL = "update [" + DBTableName + "] set ";
            bool updated = false;
            string WHEREField = "";
            string WHEREValue = "";
            bool afterFirst = false;

            PropertyInfo[] props = this.GetType().GetProperties();
            MetaDataFieldAttribute mda;
            foreach (PropertyInfo pi in props)
            {
                foreach (object attr in pi.GetCustomAttributes(typeof(MetaDataFieldAttribute), true))
                {
                    if (attr.GetType() == typeof(MetaDataFieldAttribute))
                    {
                        mda = attr as MetaDataFieldAttribute;
                        if (mda.IsPrimaryKey)
                        {
                            WHEREField = mda.FieldName;
                            WHEREValue = pi.GetValue(this, null).ToString();
                            if (mda.Type == typeof(string)){
                                WHEREValue = "'" + WHEREValue.Replace("'", "''") + "'";
                            }

                        }

                        if (mda.Updateable)
                        {
                            // afterFirst puts a comma before every set item except the first.
                            if (afterFirst)
                            {
                                updateSQL = updateSQL + ", ";
                            }

                            if (mda.Type == typeof(bool))
                            {
                                updateSQL = updateSQL + "[" + mda.FieldName + "] = " + ((bool)pi.GetValue(this, null) ? "-1" : "0");
                            }
                            else if (mda.Type == typeof(string))
                            {
                                updateSQL = updateSQL + "[" + mda.FieldName + "] = '" + ((string)pi.GetValue(this, null)).Replace("'","''") + "'";
                            }
                            else if (mda.Type == typeof(DateTime))
                            {
                                updateSQL = updateSQL + "[" + mda.FieldName + "] = '" + ((DateTime)pi.GetValue(this, null)).ToString("dd-MMM-yyyy") + "'";
                            }
                            else
                            {
                                updateSQL = updateSQL + "[" + mda.FieldName + "] = " + pi.GetValue(this, null).ToString();
                            }

                            updated = true;
                            afterFirst = true;
                        }
                    }
                }
            }

            // With no updateable property there is nothing to set, so no statement is sent.
            if (!updated) { return; }

            updateSQL = updateSQL + " where [" + WHEREField + "] = " + WHEREValue;

            _GData.GetDataValue(updateSQL);

        }
        #endregion

        private void Refresh()
        {
            SetData(MySQLQuery);
        }

        #region DBTableName
        internal abstract string DBTableName { get; }
        #endregion

    }

    
}
