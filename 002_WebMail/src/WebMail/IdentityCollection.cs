/*
 * Typed wrapper over CollectionBase that stores identities in its inner list and casts them back
 * to Identity on reads.
 */
using System;
using System.Collections;

namespace WebMail
{
	/// <summary>
	/// Collection of identities.
	/// </summary>
	public class IdentityCollection : CollectionBase
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="IdentityCollection"/> class.
		/// </summary>
		public IdentityCollection()
		{
		}

		/// <summary>
		/// [indexer].
		/// </summary>
		/// <value>Identity instance.</value>
		public Identity this[int index]  
		{
			get  
			{
				// Out-of-range indexes throw ArgumentOutOfRangeException from the inner list.
				return((Identity)List[index]);
			}

			set  
			{
				List[index] = value;
			}
		}

		/// <summary>
		/// Gets the item from the collection by ID.
		/// </summary>
		/// <param name="ID">ID of the identity.</param>
		/// <returns>Identity class instance or null, if not found.</returns>
		public Identity GetItem(int ID)
		{
			// Linear search returning the first identity with this ID; virtual identities all have
			// ID 0, so several can share it.
			foreach (Identity identity in this.List)
				if (identity.ID == ID)
					return identity;
			
			return null;
		}
 
		/// <summary>
		/// Adds an instance of Identity class to the collection.
		/// </summary>
		/// <param name="value">Identity class instance to add.</param>
		/// <returns>Added identity position.</returns>
		public int Add(Identity value)  
		{
			// Returns the new item's index; duplicates are allowed.
			return(List.Add(value));
		}

		/// <summary>
		/// Gets the position of the specified identity.
		/// </summary>
		/// <param name="value">Identity class instance to get.</param>
		/// <returns>Identity position in the collection.</returns>
		public int IndexOf(Identity value)  
		{
			// Identity does not override Equals, so this matches the same instance only and
			// returns -1 when absent.
			return(List.IndexOf(value));
		}

		/// <summary>
		/// Inserts an identity at specified position.
		/// </summary>
		/// <param name="index">Position to insert to.</param>
		/// <param name="value">Identity class instance to insert.</param>
		public void Insert(int index, Identity value)  
		{
			List.Insert(index, value);
		}

		/// <summary>
		/// Removes the specified identity from the collection.
		/// </summary>
		/// <param name="value">Identity class instance to remove.</param>
		public void Remove(Identity value)  
		{
			// CollectionBase throws ArgumentException when the instance is not in the collection.
			List.Remove(value);
		}

		/// <summary>
		/// Determines whether the specified identity exists in the collection.
		/// </summary>
		/// <param name="value">Identity class instance to search.</param>
		/// <returns>Boolean value.</returns>
		public bool Contains(Identity value)  
		{
			return(List.Contains(value));
		}
	}
}
