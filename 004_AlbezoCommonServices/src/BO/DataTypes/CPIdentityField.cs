using System;

namespace Albezo.CommonServices.BO.DataTypes
{
    /// <summary>
    /// Holds an id with up to three display names. The constructors that take no name set the names
    /// to empty strings; names passed in as null are kept as null.
    /// </summary>
    public class CPIdentityField<T>
    {
        private T _id;
         /// <summary>
        /// Gets the unique identifier for the item in the list.
        /// </summary>
        public T Id { get { return this._id; } set { this._id = value; } }

        private string _name;
        /// <summary>
        /// Gets the name for the item in the list.
        /// </summary>
        public string Name { get { return this._name; } set { this._name = value; } }

        private string _alternameName;
        /// <summary>
        /// Gets the alternate name for the item in the list.
        /// </summary>
        public string AlternateName { get { return this._alternameName; } set { this._alternameName = value; } }

        private string _fullnameName;

        /// <summary>
        /// Gets the full name for the item in the list.
        /// </summary>
        public string FullName { get { return this._fullnameName; } set { this._fullnameName = value; } }

        private bool _emptyIdIsNull;
        /// <summary>
        /// Read-only after construction; it decides whether an empty string or Guid.Empty id is
        /// written to the database as DBNull.
        /// </summary>
        public bool EmptyIdIsNull { get { return this._emptyIdIsNull; } }

        public CPIdentityField() { }

        public static CPIdentityField<T> Copy(CPIdentityField<T> obj)
        {
            // Makes a shallow copy: a reference-type Id is shared with the source, not cloned.
            return new CPIdentityField<T>(obj.Id, obj.EmptyIdIsNull, obj.Name, obj.AlternateName,obj.FullName);
        }

        /// <summary>
        /// Initializes a new instance of an <see cref="IdentityField"/> <see cref="Guid"/> with a specified identifier.
        /// </summary>
        /// <param name="id">A value of type <see cref="Guid"/> which represents the unique identity for the item.</param>
        public CPIdentityField(T id)
        {
            this._id = id;
            this._emptyIdIsNull = false;
            this._name = string.Empty;
            this._alternameName = string.Empty;
            this._fullnameName = string.Empty;
        }
        
        /// <summary>
        /// Initializes a new instance of an <see cref="IdentityField"/> <see cref="Guid"/> with a specified identifier and name.
        /// </summary>
        /// <param name="id">A value of type <see cref="Guid"/> which represents the unique identity for the item.</param> 
        /// <param name="name">A value of type <see cref="String"/> which represents the name for the item.</param>
        public CPIdentityField(T id, string name)
        {
            this._id = id;
            this._emptyIdIsNull = false;
            this._name = name;
            this._alternameName = string.Empty;
            this._fullnameName = string.Empty;
        }

        /// <summary>
        /// Initializes a new instance of an <see cref="IdentityField"/> <see cref="Guid"/> with a specified identifier, name and alternate name.
        /// </summary>
        /// <param name="id">A value of type <see cref="Guid"/> which represents the unique identity for the item.</param> 
        /// <param name="name">A value of type <see cref="String"/> which represents the name for the item.</param> 
        /// <param name="alternateName">A value of type <see cref="String"/> which represents the alternate name for the item.</param> 
        public CPIdentityField(T id, string name, string alternateName)
        {
            this._id = id;
            this._emptyIdIsNull = false;
            this._name = name;
            this._alternameName = alternateName;
            this._fullnameName = string.Empty;
        }

        /// <summary>
        /// Initializes a new instance of an <see cref="IdentityField"/> <see cref="Guid"/> with a specified identifier, name, alternate name and fullname.
        /// </summary>
        /// <param name="id">A value of type <see cref="Guid"/> which represents the unique identity for the item.</param> 
        /// <param name="name">A value of type <see cref="String"/> which represents the name for the item.</param> 
        /// <param name="alternateName">A value of type <see cref="String"/> which represents the hours and minutes version of the name for the item.</param> 
        /// <param name="fullName">A value of type <see cref="String"/> which represents the days, hours and minutes version of the name for the item.</param> 
        public CPIdentityField(T id, string name, string alternateName, string fullName)
        {
            this._id = id;
            this._emptyIdIsNull = false;
            this._name = name;
            this._alternameName = alternateName;
            this._fullnameName = fullName;
        }

        /// <summary>
        /// Initializes a new instance of an <see cref="IdentityField"/> <see cref="Guid"/> with a specified identifier.
        /// </summary>
        /// <param name="id">A value of type <see cref="Guid"/> which represents the unique identity for the item.</param> 
        /// <param name="emptyIdIsNull">A <see cref="Boolean"/> value signimgying whether an empty (<see cref="String.Empty"/>) id value is null.</param>
        public CPIdentityField(T id, bool emptyIdIsNull)
        {
            this._id = id;
            this._emptyIdIsNull = emptyIdIsNull;
            this._name = string.Empty;
            this._alternameName = string.Empty;
            this._fullnameName = string.Empty;
        }

        /// <summary>
        /// Initializes a new instance of an <see cref="IdentityField"/> <see cref="Guid"/> with a specified identifier and name.
        /// </summary>
        /// <param name="id">A value of type <see cref="Guid"/> which represents the unique identity for the item.</param> 
        /// <param name="emptyIdIsNull">A <see cref="Boolean"/> value signimgying whether an empty (<see cref="String.Empty"/>) id value is null.</param>
        /// <param name="name">A value of type <see cref="String"/> which represents the name for the item.</param> 
        public CPIdentityField(T id, bool emptyIdIsNull, string name)
        {
            this._id = id;
            this._emptyIdIsNull = emptyIdIsNull;
            this._name = name;
            this._alternameName = string.Empty;
            this._fullnameName = string.Empty;
        }
        /// <summary>
        /// Initializes a new instance of an <see cref="IdentityField"/> <see cref="Guid"/> with a specified identifier, name and alternate name.
        /// </summary>
        /// <param name="id">A value of type <see cref="Guid"/> which represents the unique identity for the item.</param> 
        /// <param name="emptyIdIsNull">A <see cref="Boolean"/> value signimgying whether an empty (<see cref="String.Empty"/>) id value is null.</param> 
        /// <param name="name">A value of type <see cref="String"/> which represents the name for the item.</param> 
        /// <param name="alternateName">A value of type <see cref="String"/> which represents the alternate name for the item.</param> 
        public CPIdentityField(T id, bool emptyIdIsNull, string name, string alternateName)
        {
            this._id = id;
            this._emptyIdIsNull = emptyIdIsNull;
            this._name = name;
            this._alternameName = alternateName;
            this._fullnameName = string.Empty;
        }

        /// <summary>
        /// Initializes a new instance of an <see cref="IdentityField"/> <see cref="Guid"/> with a specified identifier, name, alternate name and fullname.
        /// </summary>
        /// <param name="id">A value of type <see cref="Guid"/> which represents the unique identity for the item.</param> 
        /// <param name="emptyIdIsNull">A <see cref="Boolean"/> value signimgying whether an empty (<see cref="String.Empty"/>) id value is null.</param>
        /// <param name="name">A value of type <see cref="String"/> which represents the name for the item.</param> 
        /// <param name="alternateName">A value of type <see cref="String"/> which represents the hours and minutes version of the name for the item.</param> 
        /// <param name="fullName">A value of type <see cref="String"/> which represents the days, hours and minutes version of the name for the item.</param> 
        public CPIdentityField(T id, bool emptyIdIsNull, string name, string alternateName, string fullName)
        {
            this._id = id;
            this._emptyIdIsNull = emptyIdIsNull;
            this._name = name;
            this._alternameName = alternateName;
            this._fullnameName = fullName;
        }

        public object DBValue
        {
            get
            {
                // Gives DBNull for a null id, or for an empty string or Guid.Empty id when
                // EmptyIdIsNull is set. Otherwise the raw id is returned, so Guid.Empty is written
                // as-is when the flag is false.
                if (_id == null || (this._id.GetType().Equals(typeof(string)) && string.IsNullOrEmpty(this._id.ToString()) && _emptyIdIsNull) || (_id == null || this._id.GetType().Equals(typeof(Guid)) && object.Equals(this._id, Guid.Empty) && _emptyIdIsNull))
                    return DBNull.Value;
                
                return this._id;
            }
        }

        /// <summary>
        /// Gets a value representing whether this object represents an empty id value.
        /// </summary>
        public bool IsEmpty
        {
            get {
                // Unlike DBValue, this ignores EmptyIdIsNull: an empty string or Guid.Empty always
                // counts as empty. Integer ids, 0 included, never count as empty.
                if (_id == null || (this._id.GetType().Equals(typeof(string)) && string.IsNullOrEmpty(this._id.ToString()) || (_id == null || this._id.GetType().Equals(typeof(Guid)) && object.Equals(this._id, Guid.Empty))))
                    return true;
 
                return false;

            }
        }
        /// <summary>
        /// Gets a string representing the id value.
        /// </summary>
        public string Text
        {
            // Throws NullReferenceException when Id is null, and so does ToString below. The
            // setter discards the value it is given.
            get { return this.Id.ToString(); }
            set { }
        }
        public override string ToString()
        {
            return this.Text.ToString();
        }

        public override int GetHashCode()
        {
            // Hashes only on Id, and throws when Id is null. Equals is not overridden, so two
            // fields with the same Id are still not equal.
            return this.Id.GetHashCode();
        }
    }
}
