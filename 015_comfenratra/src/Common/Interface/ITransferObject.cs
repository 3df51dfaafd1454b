using System;
using System.Collections.Generic;

namespace com.fenratra.Common.Interface
{
    /// <summary>
    /// Transference Object (TRO) presentation for sending information.
    /// </summary>
    public interface ITransferObject : IEnumerable<KeyValuePair<string, object>>
    {
        /// <summary>
        /// Adds TRO.
        /// </summary>
        /// <param name="name">TRO name</param>
        /// <param name="value">TRO value</param>
        void Add(String name, Object value);

        /// <summary>
        /// Gets TRO.
        /// </summary>
        /// <param name="name">TRO name</param>
        Object GetItem(String name);

        /// <summary>
        /// Deletes TRO.
        /// </summary>
        /// <param name="name">TRO name</param>
        void Remove(String name);
    }
}
