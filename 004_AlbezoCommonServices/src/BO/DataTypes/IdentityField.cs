using System;
using System.Collections.Generic;
using Csla;
using Csla.Core;
using Csla.Serialization.Mobile;

namespace Albezo.CommonServices.BO.DataTypes
{
    /// <summary>
    /// This class maintains the Identity of an Entity pair, such as UDF valuelists, Resource Staffing Profiles, etc...
    /// </summary>
    [Serializable]
    public class IdentityField<T> : ICloneable, ISmartField, IMobileObject, IEquatable<IdentityField<T>>
    {
        /// <summary>
        /// Default no-args constructor: an empty identity (default Id, no names).
        /// </summary>
        public IdentityField()
        { }

        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="id">System ID (Database Value)</param>
        public IdentityField(T id)
        {
            // Id is stored as given; a null or empty Id is allowed here, and IsEmpty and DBValue
            // decide how it is treated later.
            Id = id;
            // Without the flag, an empty string or Guid.Empty Id is written to the database as
            // itself rather than as DBNull.
            EmptyIdIsNull = false;
            Name = string.Empty;
            AlternateName = string.Empty;
            FullName = string.Empty;
        }

        /// <summary>
        /// Construct IdentityField with default EmptyIdIsNull value.
        /// </summary>
        /// <param name="id">System ID (Database Value)</param>
        /// <param name="name">Friendly Name (Display Value)</param>
        public IdentityField(T id, string name)
        {
            Id = id;
            EmptyIdIsNull = false;
            Name = name;
            AlternateName = string.Empty;
            FullName = string.Empty;
        }

        /// <summary>
        /// Construct IdentityField with default EmptyIdIsNull value.
        /// </summary>
        /// <param name="id">System ID (Database Value)</param>
        /// <param name="name">Friendly Name (Display Value)</param>
        /// <param name="alternateName">Local Name (Display Value)</param>
        public IdentityField(T id, string name, string alternateName)
        {
            Id = id;
            EmptyIdIsNull = false;
            Name = name;
            AlternateName = alternateName;
            FullName = string.Empty;
        }

        /// <summary>
        /// Construct IdentityField with default EmptyIdIsNull value.
        /// </summary>
        /// <param name="id">System ID (Database Value)</param>
        /// <param name="name">Friendly Name (Display Value)</param>
        /// <param name="alternateName">Local Name (Display Value)</param>
        /// <param name="fullName">Full Description (Display Value)</param>
        public IdentityField(T id, string name, string alternateName, string fullName)
        {
            Id = id;
            EmptyIdIsNull = false;
            Name = name;
            AlternateName = alternateName;
            FullName = fullName;
        }

        /// <summary>
        /// Construct IdentityField with default EmptyIdIsNull value.
        /// </summary>
        /// <param name="id">System ID (Database Value)</param>
        public IdentityField(T id, bool emptyIdIsNull)
        {
            Id = id;
            EmptyIdIsNull = emptyIdIsNull;
            Name = string.Empty;
            AlternateName = string.Empty;
            FullName = string.Empty;
        }

        /// <summary>
        /// Construct IdentityField with default EmptyIdIsNull value.
        /// </summary>
        /// <param name="id">System ID (Database Value)</param>
        /// <param name="name">Friendly Name (Display Value)</param>
        public IdentityField(T id, bool emptyIdIsNull, string name)
        {
            Id = id;
            EmptyIdIsNull = emptyIdIsNull;
            Name = name;
            AlternateName = string.Empty;
            FullName = string.Empty;
        }

        /// <summary>
        /// Construct IdentityField with default EmptyIdIsNull value.
        /// </summary>
        /// <param name="id">System ID (Database Value)</param>
        /// <param name="name">Friendly Name (Display Value)</param>
        /// <param name="alternateName">Local Name (Display Value)</param>
        public IdentityField(T id, bool emptyIdIsNull, string name, string alternateName)
        {
            Id = id;
            EmptyIdIsNull = emptyIdIsNull;
            Name = name;
            AlternateName = alternateName;
            FullName = string.Empty;
        }

        /// <summary>
        /// Construct IdentityField with default EmptyIdIsNull value.
        /// </summary>
        /// <param name="id">System ID (Database Value)</param>
        /// <param name="name">Friendly Name (Display Value)</param>
        /// <param name="alternateName">Local Name (Display Value)</param>
        /// <param name="fullName">Full Description (Display Value)</param>
        public IdentityField(T id, bool emptyIdIsNull, string name, string alternateName, string fullName)
        {
            Id = id;
            EmptyIdIsNull = emptyIdIsNull;
            Name = name;
            AlternateName = alternateName;
            FullName = fullName;
        }

        /// <summary>
        /// An alternate name, usually the local language value from the db
        /// </summary>
        public string AlternateName { get; private set; }

        /// <summary>
        /// Value tostore in db for this Id
        /// </summary>
        public object DBValue
        {
            get
            {
                // Null Id always maps to DBNull; an empty string or Guid.Empty maps to DBNull only
                // when EmptyIdIsNull is set. For example, Guid.Empty with the flag false returns
                // Guid.Empty.
                if (Id == null ||
                    (Id is string && (string.IsNullOrEmpty(Id.ToString()) &&
                        EmptyIdIsNull)) ||
                    (Id == null || (Id is Guid && Id.Equals(Guid.Empty) && EmptyIdIsNull)))
                {
                    return DBNull.Value;
                }
                // Returned boxed as object so callers can pass it straight to a data parameter.
                return Id;
            }
        }

        /// <summary>
        /// empty/null
        /// </summary>
        public bool EmptyIdIsNull { get; private set; }

        /// <summary>
        /// The full name of the item which the Identity represents
        /// </summary>
        public string FullName { get; private set; }

        /// <summary>
        /// The Id of the item for which the Identity represents
        /// </summary>
        public T Id { get; private set; }

        /// <summary>
        /// The Name of the item for which the Identity represents
        /// </summary>
        public string Name { get; private set; }

        /// <summary>
        /// Creates a copy of the current IdentityField.
        /// </summary>
        /// <returns>A new instance of IdentityField.</returns>
        public object Clone()
        {
            return GetClone();
        }

        /// <summary>
        /// Determines if the specified IdentityField instance is equal to the current instance.
        /// </summary>
        /// <param name="other">The other IdentityField instance to compare.</param>
        /// <returns>A value indicating if the instance are equal.</returns>
        public bool Equals(IdentityField<T> other)
        {
            // Any instance is unequal to null.
            if (other == null)
            {
                return false;
            }

            // Short-circuit in case of reference equality, faster than an IL-comparison anyway
            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // First comparing id is faster than comparing name
            return EqualityComparer<T>.Default.Equals(Id, other.Id) &&
                   (EmptyIdIsNull == other.EmptyIdIsNull) &&
                   (string.IsNullOrEmpty(other.AlternateName) || string.Equals(AlternateName, other.AlternateName)) &&
                   (string.IsNullOrEmpty(other.FullName) || string.Equals(FullName, other.FullName)) &&
                   (string.IsNullOrEmpty(other.Name) || string.Equals(Name, other.Name));
        }

        /// <summary>
        /// Gets the object's children
        /// </summary>
        /// <param name="info">SerializationInfo object</param>
        /// <param name="formatter">MobileFormatter object</param>
        public void GetChildren(SerializationInfo info, MobileFormatter formatter)
        { }

        /// <summary>
        /// Gets the IdentityField state.
        /// </summary>
        /// <param name="info">Serialization info.</param>
        public void GetState(SerializationInfo info)
        {
            // These key strings must match SetState exactly, spelling included, or MobileFormatter
            // round-trips lose the values.
            info.AddValue("IdentityField._id", Id);
            info.AddValue("IdentityField._emptyIdIsNull", EmptyIdIsNull);
            info.AddValue("IdentityField._name", Name);
            info.AddValue("IdentityField._alternameName", AlternateName);
            info.AddValue("IdentityField._fullnameName", FullName);
        }

        /// <summary>
        /// Setsthe object's children
        /// </summary>
        /// <param name="info">SerializationInfo object</param>
        /// <param name="formatter">MobileFormatter object</param>
        public void SetChildren(SerializationInfo info, MobileFormatter formatter)
        { }

        /// <summary>
        /// Sets the IdentityField state.
        /// </summary>
        /// <param name="info">Serialization info.</param>
        public void SetState(SerializationInfo info)
        {
            // Reads back the keys written by GetState; renaming a key on one side only breaks
            // deserialization of existing payloads.
            Id = info.GetValue<T>("IdentityField._id");
            EmptyIdIsNull = info.GetValue<bool>("IdentityField._emptyIdIsNull");
            Name = info.GetValue<string>("IdentityField._name");
            AlternateName = info.GetValue<string>("IdentityField._alternameName");
            FullName = info.GetValue<string>("IdentityField._fullnameName");
        }

        #region Class Members


        /// <summary>
        /// Returns a value indicating whether the Id of the IdentityField is empty.
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                // Unlike DBValue, this ignores EmptyIdIsNull: an empty string or Guid.Empty Id is
                // always reported as empty.
                return (Id == null ||
                        (Id is string && string.IsNullOrEmpty(Id.ToString())) ||
                        (Id == null || (Id is Guid && Id.Equals(Guid.Empty))));
            }
        }

        /// <summary>
        /// Gets or sets the IdentityField as a string. For xml serialization.
        /// </summary>
        /// <value>The text.</value>
        public string Text
        {
            // Throws NullReferenceException when Id is null, so ToString does the same.
            get { return Id.ToString(); }
            // The setter ignores its value; it exists so XML serialization sees a read-write
            // property.
            set { }
        }

        /// <summary>
        /// Creates a new IdentityField object and set its state to the given IdentityField object.
        /// </summary>
        /// <param name="obj">IdentityField object to copy.</param>
        /// <returns>IdenitityField object with same state as the given IdentityField object.</returns>
        public static IdentityField<T> Copy(IdentityField<T> obj)
        {
            // obj must not be null; all five values, including EmptyIdIsNull, carry over to the
            // new instance.
            return new IdentityField<T>(obj.Id, obj.EmptyIdIsNull, obj.Name, obj.AlternateName, obj.FullName);
        }

        #endregion

        #region Operator Overrides

        /// <summary>
        /// Determines if the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">The object to compare.</param>
        /// <returns>A value indicating if the objects are equal.</returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            // Short-circuit in case of reference equality, faster than an IL-comparison anyway
            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // Exact type match is required, so a derived type never equals the base type even with
            // the same values.
            return obj.GetType() == this.GetType() && Equals((IdentityField<T>)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Only Id and EmptyIdIsNull are hashed, because Equals can treat differing names
                // as equal; names must stay out of the hash to keep equal values in the same
                // bucket. The unchecked block lets the multiply by 397 wrap instead of throwing.
                return (EmptyIdIsNull.GetHashCode() * 397) ^ (EqualityComparer<T>.Default.GetHashCode(Id));
            }
        }

        /// <summary>
        /// String representation of this object
        /// </summary>
        /// <returns>Returns the same value as the Text property.</returns>
        public override string ToString()
        {
            return Text;
        }

        /// <summary>
        /// Create a clone of the current object.
        /// </summary>
        /// <returns>Clone of the specified object.</returns>
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
        protected virtual object GetClone()
        {
            // Copies through CSLA's cloner, which relies on the type being serializable.
            return ObjectCloner.Clone(this);
        }
        #endregion
    }
}
