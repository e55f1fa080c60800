/*
 * Keyed object cache contract. The Set overloads combine a CacheExpirationType (absolute or
 * sliding), a TimeSpan duration and a session flag; Get and Remove take the same key, with an
 * optional session flag.
 */
using System;

namespace Fendelor.Caching
{
	public enum CacheExpirationType
	{
		AbsoluteExpiration,
		SlidingExpiration
	}

	public interface ICacheProvider
	{
		void Set(String key, Object value);

		void Set(String key, Object value, Boolean useSession);

		void Set(String key, Object value, TimeSpan cacheDuration);

		void Set(String key, Object value, CacheExpirationType expiration);

		void Set(String key, Object value, CacheExpirationType expiration, TimeSpan cacheDuration, Boolean useSession);

		Object Get(String key);

		Object Get(String key, Boolean useSession);

		void Remove(String key);

		void Remove(String key, Boolean useSession);
	}
}
