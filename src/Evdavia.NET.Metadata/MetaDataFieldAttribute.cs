/*
 * Marks a property with the column it maps to and that column's type. It also records whether
 * Update may write the column and whether it is the row key used in Update's WHERE. SetFieldValues
 * and Update read these marks by reflection.
 */
using System;

namespace Evdavia.NET.Metadata
{
    class MetaDataFieldAttribute : Attribute
    {
        public bool IsPrimaryKey { get; set; }
        public string FieldName { get; set; }
        public Type Type { get; set; }
        public bool Updateable { get; set; }

        /// <summary>
        /// Updateable and IsPrimaryKey stay false, so the column is read but never written.
        /// </summary>
        public MetaDataFieldAttribute(string fieldname, Type type)
        {
            FieldName = fieldname;
            Type = type;
            Updateable = false;
        }

        public MetaDataFieldAttribute(string fieldname, Type type, bool updateable)
        {
            FieldName = fieldname;
            Type = type;
            Updateable = updateable;
        }

        public MetaDataFieldAttribute(string fieldname, Type type, bool updateable, bool isPrimaryKey)
        {
            FieldName = fieldname;
            Type = type;
            Updateable = updateable;
            IsPrimaryKey = isPrimaryKey;
        }
    }
}
