/*
 * Keeps shared instances in a dictionary keyed by ContainerKey. Register throws if the key is
 * already present, because Dictionary.Add rejects duplicates.
 */
namespace com.fenratra.RalnoLio.Utils
{
    using System.Collections.Generic;

    public class Container
    {
        private readonly Dictionary<ContainerKey, object> container = new Dictionary<ContainerKey, object>();

        public void Register<T>(ContainerKey key, T instance)
        {
            this.container.Add(key, instance);
        }

        /// <summary>
        /// Returns the type default both when the key is missing and when the stored object is not
        /// of the requested type, so callers cannot tell the two cases apart.
        /// </summary>
        public T Resolve<T>(ContainerKey key)
        {
            if (this.container.TryGetValue(key, out object objResult))
            {
                if (objResult is T result)
                {
                    return result;
                }

                return default(T);
            }

            return default(T);
        }
    }
}
