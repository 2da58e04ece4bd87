using System;
using System.Collections.Generic;

namespace Melretro.RADIUS.Common
{
	/// <summary>
	/// Represents a collection of RADIUS Attributes
	/// </summary>
	public class AttributeCollection : List<Attribute>
	{
		/// <summary>
		/// Gets the attribute by Name
		/// </summary>
		/// <param name="Name">Attribute name</param>
		/// <returns>Attribute</returns>
		public Attribute this[string Name]
		{
			// The name match ignores case, and the loop keeps going after a hit, so the last
			// matching attribute wins; null means no match.
			get
			{
				Attribute r = null;
				foreach (Attribute a in this)
				{
					// An attribute whose Name is null throws here rather than being skipped.
					if (a.Name.Equals(Name, StringComparison.InvariantCultureIgnoreCase))
					{
						r = a;
					}
				}
				return r;
			}
		}

		/// <summary>
		/// Gets the attribute by Code
		/// </summary>
		/// <param name="Code">Attribute code</param>
		/// <returns>Attribute</returns>
		public Attribute this[Enums.AttributeCodes Code]
		{
			// The last attribute with this code wins, so for repeated attributes only the final
			// one is returned.
			get
			{
				Attribute r = null;
				foreach (Attribute a in this)
				{
					if (a.Code != Code) continue;
					r = a;
				}
				return r;
			}
		}

		/// <summary>
		/// Gets the attribute by Code
		/// </summary>
		/// <param name="Code">Attribute code</param>
		/// <returns>Attribute</returns>
		public Attribute this[int Code]
		{
			get
			{
				Attribute r = null;
				foreach (Attribute a in this)
				{
					if ((int)a.Code != Code) continue;
					r = a;
				}

				return r;
			}
		}

        /// <summary>
        /// Gets the attribute by vendor and VSA code
        /// </summary>
        /// <param name="Vendor">The vendor.</param>
        /// <param name="VSACode">The VSA code.</param>
        /// <returns>Attribute</returns>
        public Attribute this[int Vendor, int VSACode]
        {
            get
            {
                Attribute r = null;
                foreach (Attribute a in this)
                {
                    // Both vendor and VSA code must match; the last such attribute is returned.
                    if (a.VendorCode != Vendor) continue;
                    if (a.VSACode != VSACode) continue;
                    r = a;
                }
                return r;
            }
        }

        /// <summary>
        /// Gets the attribute by vendor, VSA code and name.
        /// </summary>
        /// <param name="Vendor">The vendor.</param>
        /// <param name="VSACode">The VSA code.</param>
        /// <param name="Name">The name.</param>
        /// <returns>Attribute</returns>
        public Attribute this[int Vendor, int VSACode, string Name]
        {
            get
            {
                Attribute r = null;
                foreach (Attribute a in this)
                {
                    // All three keys must match, and the name still ignores case.
                    if (!a.Name.Equals(Name, StringComparison.InvariantCultureIgnoreCase)) continue;
                    if (a.VendorCode != Vendor) continue;
                    if (a.VSACode != VSACode) continue;
                    r = a;

                }
                return r;
            }
        }

		/// <summary>
		/// Returns whether an attribute exists
		/// </summary>
		/// <param name="Name">Attribute name</param>
		/// <returns>True if exists</returns>
		public bool Contains(string Name)
		{
			return this[Name] != null;
		}

		/// <summary>
		/// Returns whether an attribute exists
		/// </summary>
		/// <param name="Code">Attribiute code</param>
		/// <returns>True if exists</returns>
		public bool Contains(Enums.AttributeCodes Code)
		{
			return this[Code] != null;
		}

        /// <summary>
        /// Returns whether an attribute exists
        /// </summary>
        /// <param name="Vendor">The vendor.</param>
        /// <param name="VSACode">The VSA code.</param>
        /// <returns>True if exists</returns>
        public bool Contains(int Vendor, int VSACode)
        {
            return this[Vendor, VSACode] != null;
        }

        /// <summary>
        /// Returns whether an attribute exists
        /// </summary>
        /// <param name="Vendor">The vendor.</param>
        /// <param name="VSACode">The VSA code.</param>
        /// <param name="Name">The name.</param>
        /// <returns>True if exists</returns>
        public bool Contains(int Vendor, int VSACode, string Name)
        {
            return this[Vendor, VSACode, Name] != null;
        }

		/// <summary>
		/// Removes an attribute by Name
		/// </summary>
		/// <param name="Name">Attribute name</param>
		public void Remove(string Name)
		{
			// If no attribute has this name, null is passed and nothing is removed; with
			// duplicates, only the first stored instance equal to the last match is removed.
			base.Remove(this[Name]);
		}

		/// <summary>
		/// Clones the attribute collection
		/// </summary>
		/// <returns>Copy of the attribute collection</returns>
		public AttributeCollection Clone()
		{
			AttributeCollection res = new AttributeCollection();
			// Each attribute is cloned on its own, so changing an attribute in the copy leaves the
			// source collection's attribute as it was.
			foreach (Attribute a in this) res.Add(a.Clone());

			return res;
		}
	}
}
