using System;
using System.Collections.Generic;
using com.fenratra.Common.Interface;

namespace com.fenratra.Common
{
    /// <summary>
    /// Transference object.
    /// </summary>
    public class CTransferObject : ITransferObject
    {
        #region Fields

        /// <summary>
        /// Data container
        /// </summary>
        private readonly Dictionary<string, object> _dataContainer;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="CTransferObject"/> class.
        /// </summary>
        public CTransferObject()
        {
            _dataContainer = new Dictionary<string, object>();
        }

        #endregion

        #region ITransferObject Members

        /// <summary>
        /// Adds value to TransferObject.
        /// </summary>
        /// <param name="name">Name</param>
        /// <param name="value">Value</param>
        public void Add(string name, object value)
        {
            if (!_dataContainer.ContainsKey(name))
            {
                _dataContainer.Add(name, value);
            }
            else
            {
                throw new ApplicationException(string.Format("Key \"{0}\" allready exists in Transfer Object!", name));
            }
        }

        /// <summary>
        /// Returns value stored in TransferObject.
        /// </summary>
        /// <param name="name">Name</param>
        /// <returns></returns>
        public object GetItem(string name)
        {
            if (_dataContainer.ContainsKey(name))
            {
                return _dataContainer[name];
            }

            throw new ApplicationException(string.Format("Key \"{0}\" not exists in Transfer Object!", name));
        }

        /// <summary>
        /// Removes value stored in the TransferObject.
        /// </summary>
        /// <param name="name">Name</param>
        public void Remove(string name)
        {
            if (_dataContainer.ContainsKey(name))
            {
                _dataContainer.Remove(name);
            }
            else
            {
                throw new ApplicationException(string.Format("Key \"{0}\" not exists in Transfer Object!", name));
            }
        }

        /// <summary>
        /// Gets an enumerator for all properties.
        /// </summary>
        /// <returns>A structure which can be use on 'foreach'</returns>
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return _dataContainer.GetEnumerator();
        }

        /// <summary>
        /// Gets an enumerator for all properties.
        /// </summary>
        /// <returns>A structure which can be use on 'foreach'</returns>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion
    }
}
