using System.Collections.Generic;

namespace WebMail
{
	/// <summary>
	/// Key and value pairs in the order they were added, where a key may come more than once.
	/// </summary>
	public class DublicatedKeyDictionary<TKey, TValue> : List<KeyValuePair<TKey, TValue>>
	{
		public DublicatedKeyDictionary(IEqualityComparer<TKey> comparer)
		{
		}

		public void Add(TKey key, TValue value)
		{
			Add(new KeyValuePair<TKey, TValue>(key, value));
		}
	}
}
