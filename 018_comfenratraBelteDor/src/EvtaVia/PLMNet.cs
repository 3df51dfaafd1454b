/*
 * Copies a tree of COM objects from XPlmComDataTypes into serializable .NET mirror classes, writes
 * that tree to a file with BinaryFormatter, and reads it back as new COM objects. A document holds
 * child documents and a parameter list. The parameter list holds field, structure and table
 * collections, and tables and structures hold further field collections. Each Set method copies
 * its COM source and then calls Set on new mirror children, so one call on the root copies the
 * whole tree. Serialize writes everything reachable from the instance it is called on. DeSerialize
 * reads a file, checks every type name in it against a restricted set, and calls ToCOM on the
 * root, which builds the COM tree again from the bottom up.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Xml.Schema;
using System.Xml.Serialization;
using XPlmComDataTypes;

using System.Runtime.Serialization.Formatters.Binary;

using System.IO;

namespace EvtaVia
{
    /// <summary>
    /// Serializer BaseClass
    /// </summary>
    [Serializable]
    public class Serializer
    {
        /// <summary>
        /// Serialize util function
        /// </summary>
        /// <exception cref="SerializationException"></exception>
        public void Serialize(string path)
        {
            // Shared by every mirror class: BF.Serialize gets `this`, so the runtime subclass and
            // every field reachable from it are written, not just this base type.
            FileStream fs = null;
            BinaryFormatter BF = new BinaryFormatter();

            try
            {
                // FileMode.Create makes a new file or truncates an existing one at path.
                fs = new FileStream(path, FileMode.Create);

                BF.Serialize(fs, this);
            }
            catch (SerializationException)
            {
                throw;
            }
            finally
            {
                if (fs != null)
                {
                    // Runs in finally, so the file handle is released whether or not serialization
                    // throws.
                    fs.Close();
                }
            }
        }

        /// <summary>
        /// Test Serialize util function
        /// </summary>
        /// <exception cref="SerializationException"></exception>
        public void TestSerialize()
        {
            // Serializes into a memory buffer that is then thrown away. Its only effect is to
            // throw when some object reachable from this instance cannot be serialized, and
            // NetField.Set relies on that exception as a test.
            MemoryStream ms = null;
            BinaryFormatter serializer = new BinaryFormatter();

            try
            {
                ms = new MemoryStream();

                serializer.Serialize(ms, this);
            }
            catch (SerializationException)
            {
                throw;
            }
            finally
            {
                ms.Close();
            }
        }

        /// <summary>
        /// Deserialize util function
        /// </summary>
        /// <exception cref="SerializationException"></exception>
        public dynamic DeSerialize(string path)
        {
            // Reads a file written by Serialize and returns COM objects, not the .NET mirror.
            // FileMode.Open needs the file to exist already.
            FileStream fs = null;

            try
            {
                fs = new FileStream(path, FileMode.Open);
                BinaryFormatter BF = new BinaryFormatter();
                // The binder must be set before Deserialize runs, so that every type name in the
                // stream goes through AllowedTypesBinder.BindToType before any object is created.
                BF.Binder = new AllowedTypesBinder();

                // ToCOM is bound at runtime on the actual root class. A file written from NetTable
                // therefore gives back a new CTable tree, and a file written from NetDocument
                // gives back a CXPlmDocument tree.
                return ((dynamic)BF.Deserialize(fs)).ToCOM();
            }
            catch (SerializationException)
            {
                throw;
            }
            finally
            {
                if (fs != null)
                {
                    fs.Close();
                }
            }
        }

        /// <summary>
        /// Restricts deserialization to the types of this library, plain value types and the images that fields hold
        /// </summary>
        private sealed class AllowedTypesBinder : SerializationBinder
        {
            /// <summary>
            /// Resolves the name the stream supplies as "type, assembly". The false argument makes
            /// Type.GetType return null instead of throwing. A name that can't be resolved and a
            /// type that IsAllowed rejects both end in the same SerializationException, which stops
            /// Deserialize.
            /// </summary>
            public override Type BindToType(string assemblyName, string typeName)
            {
                Type type = Type.GetType(typeName + ", " + assemblyName, false);
                if (type != null && IsAllowed(type))
                {
                    return type;
                }
                throw new SerializationException("Type not permitted: " + typeName);
            }

            private static bool IsAllowed(Type type)
            {
                // Arrays are judged by their element type: int[] passes because int is primitive,
                // and NetField[] passes because NetField is in this assembly.
                if (type.IsArray)
                {
                    return IsAllowed(type.GetElementType());
                }
                // List<> is the only generic type accepted, and only when every type argument also
                // passes. The mirror classes keep their children in List<T>. List<NetField>
                // passes, while Dictionary<string,string> fails on its generic definition.
                if (type.IsGenericType)
                {
                    if (type.GetGenericTypeDefinition() != typeof(List<>))
                    {
                        return false;
                    }
                    foreach (Type arg in type.GetGenericArguments())
                    {
                        if (!IsAllowed(arg))
                        {
                            return false;
                        }
                    }
                    return true;
                }
                // Non-generic, non-array types pass when they are in the same assembly as
                // Serializer, are primitives, are one of the listed framework types, or are
                // Bitmap. This is the set that a NetField._Value may hold.
                return type.Assembly == typeof(Serializer).Assembly
                    || type.IsPrimitive
                    || type == typeof(object)
                    || type == typeof(string)
                    || type == typeof(decimal)
                    || type == typeof(DateTime)
                    || type == typeof(DBNull)
                    || type == typeof(System.Drawing.Bitmap);
            }
        }

        /// <summary>
        /// LOG log file
        /// </summary>
        public void LOG(string aLogMessage, string aLogFile = null)
        {
            // Writes only when aLogFile is a non-blank path. With the default null, or with
            // whitespace, the message is dropped silently.
            if (!string.IsNullOrWhiteSpace(aLogFile))
            {
                using (StreamWriter logFile = new StreamWriter(aLogFile, true))
                {
                    // The writer is opened in append mode and disposed after each call. Every
                    // message becomes one line prefixed with the local time formatted in the
                    // current culture.
                    logFile.WriteLine(DateTime.Now.ToString() + " - " + aLogMessage);
                }
            }
        }

    }

    #region NetParameterList


    /// <summary>
    /// Mirror of a parameter list: three optional child collections, each copied by its own Set and
    /// rebuilt by its own ToCOM.
    /// </summary>
    [Guid("EA70651A-1A3C-4D74-AD8C-7B2BB3A56760")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetParameterList : Serializer, INetParameterList
    {
        private NetFieldCollection _FieldCollection;
        private NetStructureCollection _StructureCollection;
        private NetTableCollection _TableCollection;

        public void Set(IParameterList parameterlist)
        {
            try
            {
                // A null source returns before any field is touched. Whatever an earlier Set
                // stored stays in place, and on a fresh instance all three collections stay null.
                if (parameterlist == null)
                {
                    return;
                }

                // All three collections are created even when the source collection is null. After
                // any Set with a non-null list, ToCOM therefore assigns three collections, some of
                // which may be empty, instead of leaving any of them unset.
                _FieldCollection = new NetFieldCollection();
                if (parameterlist.FieldCollection != null)
                {
                    _FieldCollection.Set(parameterlist.FieldCollection);
                }

                _StructureCollection = new NetStructureCollection();
                if (parameterlist.StructureCollection != null)
                {
                    _StructureCollection.Set(parameterlist.StructureCollection);
                }

                _TableCollection = new NetTableCollection();
                if (parameterlist.TableCollection != null)
                {
                    _TableCollection.Set(parameterlist.TableCollection);
                }

            }
            catch (Exception ex)
            {
                // Logs and rethrows. Every enclosing Set in the tree does the same, so one failure
                // deep in a field produces one log line per level, innermost first.
                LOG("Error --> IParameterList --> ID:" + parameterlist.Id + " --> " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Writes the whole parameter list subtree: fields, structures and tables with all of their
        /// nested collections.
        /// </summary>
        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        /// <summary>
        /// Each collection is assigned only if it is non-null. An instance that was never filled by
        /// Set becomes an empty CParameterListClass.
        /// </summary>
        internal IParameterList ToCOM()
        {
            CParameterList ParameterList = new CParameterListClass();
            if (_FieldCollection != null)
            {
                ParameterList.FieldCollection = _FieldCollection.ToCOM();
            }
            if (_StructureCollection != null)
            {
                ParameterList.StructureCollection = _StructureCollection.ToCOM();
            }
            if (_TableCollection != null)
            {
                ParameterList.TableCollection = _TableCollection.ToCOM();
            }
            return ParameterList;
        }

        /// <summary>
        /// The dynamic result of base.DeSerialize is converted to IParameterList at runtime. If the
        /// file's root is a different mirror class, the conversion fails when the method returns.
        /// </summary>
        public new IParameterList DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }

    }

    #endregion

    #region NetDocument


    /// <summary>
    /// Mirror of one document: its child documents and its parameter list. Nesting
    /// NetDocumentCollection inside NetDocument lets the tree reach any depth.
    /// </summary>
    [Guid("8046ADE0-226B-4FAC-8EEF-35BD1882EDC6")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetDocument : Serializer, INetDocument
    {
        private NetDocumentCollection _NetDocumentCollection;
        private NetParameterList _NetParameterList;

        public void Set(IXPlmDocument document)
        {
            try
            {
                // Both members are replaced on every call, before the source is read. Even when
                // the source has no children or no parameter list, ToCOM later assigns empty
                // objects for them.
                _NetDocumentCollection = new NetDocumentCollection();
                _NetParameterList = new NetParameterList();

                if (document.Children != null)
                {
                    // Recursion into the child documents: each child gets its own NetDocument with
                    // its own children.
                    _NetDocumentCollection.Set(document.Children);
                }
                if (document.ParameterList != null)
                {
                    _NetParameterList.Set(document.ParameterList);
                }
            }
            catch (Exception ex)
            {
                // The source's Id goes into the log before the exception is rethrown to the
                // caller's Set.
                LOG("Error --> IXPlmDocument --> ID:" + document.Id + " --> " + ex.Message);
                throw;
            }
        }

        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        internal IXPlmDocument ToCOM()
        {
            // The parameter list is assigned before the children. Each child's ToCOM recursively
            // builds its own subtree before it is added.
            CXPlmDocument Document = new CXPlmDocumentClass();
            if (_NetParameterList != null)
            {
                Document.ParameterList = _NetParameterList.ToCOM();
            }
            if (_NetDocumentCollection != null)
            {
                Document.Children = _NetDocumentCollection.ToCOM();
            }
            return Document;
        }

        public new IXPlmDocument DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }

    }

    #endregion

    #region NetDocumentCollection


    [Guid("ACA921DD-770F-4045-9663-D162E6D7EF29")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetDocumentCollection : Serializer, INetDocumentCollection
    {
        /// <summary>
        /// Ordered list of child documents, kept in the order the COM enumerator returns them.
        /// </summary>
        private IList<NetDocument> _DocumentCollection;

        public void Set(IXPlmDocumentCollection documentcollection)
        {
            try
            {
                if (documentcollection == null)
                {
                    return;
                }
                // A new list on each call replaces any earlier content. The null check above
                // returns before this line, so a null source leaves the old list as it was.
                _DocumentCollection = new List<NetDocument>();
                // The COM collection is enumerated and each element is passed to a new
                // NetDocument. If an element fails, the exception logs at that document, then
                // here, and then higher up.
                foreach (IXPlmDocument document in documentcollection)
                {
                    NetDocument netdocument = new NetDocument();
                    netdocument.Set(document);
                    _DocumentCollection.Add(netdocument);
                }
            }
            catch(Exception ex)
            {
                LOG("Error --> IXPlmDocumentCollection --> ID:" + documentcollection.Id + " --> " + ex.Message);
                throw;
            }
        }

        internal IXPlmDocumentCollection ToCOM()
        {
            try
            {
                // Produces a new COM collection and adds one converted document per mirror entry,
                // in list order. A list that was never set produces an empty collection.
                CXPlmDocumentCollection DocumentCollection = new CXPlmDocumentCollectionClass();

                if (_DocumentCollection != null)
                {
                    foreach (NetDocument doc in _DocumentCollection)
                    {
                        DocumentCollection.Add(doc.ToCOM());
                    }
                }

                return DocumentCollection;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        public new IXPlmDocumentCollection DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }
    }

    #endregion

    #region NetTableCollection


    [Guid("87A0C5FB-BEFA-4467-9510-C013FADA662F")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetTableCollection : Serializer, INetTableCollection
    {
        /// <summary>
        /// List of mirror tables. Every element of the COM source must cast to CTable, or the
        /// foreach throws InvalidCastException, which is logged and rethrown.
        /// </summary>
        private IList<NetTable> _TableCollection;
        public void Set(ITableCollection tablecollection)
        {
            try
            {
                if (tablecollection == null)
                {
                    return;
                }
                _TableCollection = new List<NetTable>();
                foreach (CTable table in tablecollection)
                {
                    NetTable nettable = new NetTable();
                    nettable.Set(table);
                    _TableCollection.Add(nettable);
                }
            }
            catch (Exception ex)
            {
                LOG("Error --> ITableCollection --> ID:" + tablecollection.Id + " --> " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Rebuilds the COM table collection, with each NetTable converting its own rows and
        /// attributes first.
        /// </summary>
        internal ITableCollection ToCOM()
        {
            try
            {
                CTableCollection TableCollection = new CTableCollectionClass();

                if (_TableCollection != null)
                {
                    foreach (NetTable table in _TableCollection)
                    {
                        TableCollection.Add(table.ToCOM());
                    }
                }

                return TableCollection;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        public new ITableCollection DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }
    }

    #endregion

    #region NetTable


    [Guid("FD65C541-EBE9-46AB-B3D7-26991A52DDFE")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetTable : Serializer, INetTable
    {
        /// <summary>
        /// _FieldCollectionTable holds the rows, one field collection per row. _Attributes holds
        /// the table's own fields.
        /// </summary>
        private string _Name;
        private NetFieldCollectionTable _FieldCollectionTable;
        private NetFieldCollection _Attributes;

        public void Set(ITable table)
        {
            try
            {
                if (table == null)
                {
                    return;
                }
                // The name is copied as given, null included. Unlike NetField, no "NULL"
                // substitute is used here.
                _Name = table.Name;
                // Both child containers are created even when the source has none, so ToCOM always
                // assigns them once Set has run with a non-null table.
                _FieldCollectionTable = new NetFieldCollectionTable();
                if (table.FieldCollectionTable != null)
                {
                    _FieldCollectionTable.Set(table.FieldCollectionTable);
                }
                _Attributes = new NetFieldCollection();
                if (table.Attributes != null)
                {
                    _Attributes.Set(table.Attributes);
                }

            }
            catch (Exception ex)
            {
                LOG("Error --> ITable --> ID:" + table.Id + " --> " + ex.Message);
                throw;
            }
        }

        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        internal ITable ToCOM()
        {
            // Name is set unconditionally. The row table and the attributes are assigned only when
            // non-null, which for a fresh instance never filled by Set means neither.
            CTable Table = new CTableClass();
            Table.Name = _Name;
            if (_FieldCollectionTable != null)
            {
                Table.FieldCollectionTable = _FieldCollectionTable.ToCOM();
            }
            if (_Attributes != null)
            {
                Table.Attributes = _Attributes.ToCOM();
            }
            return Table;
        }

        public new ITable DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }
    }

    #endregion

    #region NetFieldCollectionTable


    [Guid("C8EDBE3D-36B8-4D83-9689-B473D82A49E5")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetFieldCollectionTable : Serializer, INetFieldCollectionTable
    {
        /// <summary>
        /// One NetFieldCollection per source element, in order. Each element must cast to
        /// CFieldCollection.
        /// </summary>
        private IList<NetFieldCollection> _FieldCollectionTable;

        public void Set(IFieldCollectionTable fieldcollectiontable)
        {
            try
            {
                if (fieldcollectiontable == null)
                {
                    return;
                }
                _FieldCollectionTable = new List<NetFieldCollection>();
                foreach (CFieldCollection fieldcollection in fieldcollectiontable)
                {
                    NetFieldCollection netfieldcollection = new NetFieldCollection();
                    netfieldcollection.Set(fieldcollection);
                    _FieldCollectionTable.Add(netfieldcollection);
                }
            }
            catch (Exception ex)
            {
                LOG("Error --> IFieldCollectionTable --> ID:" + fieldcollectiontable.Id + " --> " + ex.Message);
                throw;
            }
        }

        internal IFieldCollectionTable ToCOM()
        {
            try
            {
                // Builds a new COM row table by converting each stored field collection and adding
                // it in order.
                CFieldCollectionTable FieldCollectionTable = new CFieldCollectionTableClass();

                if (_FieldCollectionTable != null)
                {
                    foreach (NetFieldCollection fieldcollection in _FieldCollectionTable)
                    {
                        FieldCollectionTable.Add(fieldcollection.ToCOM());
                    }
                }

                return FieldCollectionTable;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        public new IFieldCollectionTable
            DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }
    }

    #endregion

    #region NetFieldCollection


    [Guid("59E7969A-6872-4510-82E4-52BE735A970E")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetFieldCollection : Serializer, INetFieldCollection
    {
        /// <summary>
        /// Leaf-level container: a list of NetField mirrors. Tables, structures, parameter lists
        /// and field attributes all reuse it.
        /// </summary>
        private IList<NetField> _FieldCollection;

        public void Set(IFieldCollection fieldcollection)
        {
            try
            {
                if (fieldcollection == null)
                {
                    return;
                }
                _FieldCollection = new List<NetField>();
                // The elements are read through IField, so no concrete class cast is needed here.
                // Each field copies its own name, value and attributes.
                foreach (IField field in fieldcollection)
                {
                    NetField netfield = new NetField();
                    netfield.Set(field);
                    _FieldCollection.Add(netfield);
                }
            }
            catch (Exception ex)
            {
                LOG("Error --> IFieldCollection --> ID:" + fieldcollection.Id + " --> " + ex.Message);
                throw;
            }
        }

        internal IFieldCollection ToCOM()
        {
            try
            {
                // A new COM field collection with one converted field per stored NetField, in
                // order.
                CFieldCollection FieldCollection = new CFieldCollectionClass();

                if (_FieldCollection != null)
                {
                    foreach (NetField field in _FieldCollection)
                    {
                        FieldCollection.Add(field.ToCOM());
                    }
                }

                return FieldCollection;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        public new IFieldCollection DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }
    }

    #endregion

    #region NetField


    [Guid("7572B5C9-8BF1-4624-894D-58ECDA29270B")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetField : Serializer, INetField
    {
        /// <summary>
        /// The field's name, its value and an optional nested attribute collection. _Value is typed
        /// object, so it can hold anything the COM value returned.
        /// </summary>
        private string _Name;
        private object _Value;
        private NetFieldCollection _Attributes;

        public void Set(IField field)
        {
            try
            {
                _Name = field.Name;
                // The COM value is kept as is for now. Whether it can be stored is decided by the
                // serialization test below.
                _Value = field.Value;
                if (_Value == null)
                {
                    // The null substitutes come before the test so that _Value.GetType() in the
                    // catch below, and in the outer log, never runs on null. A null value or name
                    // comes back from ToCOM as the string "NULL".
                    _Value = "NULL";
                }
                if (_Name == null)
                {
                    _Name = "NULL";
                }
                try
                {
                    // Serializes this field into memory. Attributes are filled only afterwards, so
                    // for a fresh instance the test covers just the name and the value.
                    TestSerialize();
                }
                catch (Exception)
                {
                    // The unserializable value is replaced by its type's full name as a string,
                    // and the field is kept instead of failing the copy. For example, a value
                    // whose class isn't marked serializable comes back from ToCOM as that class
                    // name.
                    _Value = _Value.GetType().FullName;

                }
                // Attributes are created only when the source has them. Otherwise _Attributes
                // stays null and ToCOM leaves Field.Attributes unset.
                if (field.Attributes != null)
                {
                    _Attributes = new NetFieldCollection();
                    _Attributes.Set(field.Attributes);
                }
            }
            catch (Exception ex)
            {
                LOG("Error --> IField --> ID:" + field.Id + " --> Name:" + _Name + " --> " + _Value.GetType().FullName + ex.Message);
                throw;
            }
        }

        internal IField ToCOM()
        {
            try
            {
                CField Field = new CFieldClass();
                // Name and value are written back exactly as stored, so any "NULL" substitute or
                // type-name string reaches the COM field.
                Field.Name = _Name;
                Field.Value = _Value;
                if (_Attributes != null)
                {
                    Field.Attributes = new CFieldCollection();
                    Field.Attributes = _Attributes.ToCOM();
                }

                return Field;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        /// <summary>
        /// Forwards to the base memory test. Set calls it on this object, and through it all
        /// reachable fields are serialized.
        /// </summary>
        public void TestSerialize()
        {
            base.TestSerialize();
        }

        public new IField DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }
    }

    #endregion

    #region NetStructureCollection


    [Guid("EF04F448-A960-4E36-AEA3-37802642340C")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetStructureCollection : Serializer, INetStructureCollection
    {
        /// <summary>
        /// List of mirror structures. Every element of the COM source must cast to CStructure.
        /// </summary>
        private IList<NetStructure> _StructureCollection;

        public void Set(IStructureCollection structurecollection)
        {
            try
            {
                if (structurecollection == null)
                {
                    return;
                }
                _StructureCollection = new List<NetStructure>();
                foreach (CStructure structure in structurecollection)
                {
                    NetStructure netstructure = new NetStructure();
                    netstructure.Set(structure);
                    _StructureCollection.Add(netstructure);
                }
            }
            catch (Exception ex)
            {
                LOG("Error --> IStructureCollection --> ID:" + structurecollection.Id + " --> " + ex.Message);
                throw;
            }
        }

        internal IStructureCollection ToCOM()
        {
            try
            {
                // A new COM structure collection, with each NetStructure converted and added in
                // list order.
                CStructureCollection StructureCollection = new CStructureCollectionClass();
                if (_StructureCollection != null)
                {
                    foreach (NetStructure structure in _StructureCollection)
                    {
                        StructureCollection.Add(structure.ToCOM());
                    }
                }

                return StructureCollection;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        public new IStructureCollection DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }
    }

    #endregion

    #region NetStructure


    [Guid("8115EC7D-F8BA-4B3F-91A4-EE267B21B282")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    [Serializable]
    public class NetStructure : Serializer, INetStructure
    {
        private string _Name;
        private NetFieldCollection _FieldCollection;
        private NetFieldCollection _Attributes;

        public void Set(IStructure structure)
        {
            try
            {
                if (structure == null)
                {
                    return;
                }
                // The name is copied as given, and the field collection and attributes are always
                // created, so ToCOM assigns both after a non-null Set.
                _Name = structure.Name;
                _FieldCollection = new NetFieldCollection();
                if (structure.FieldCollection != null)
                {
                    _FieldCollection.Set(structure.FieldCollection);
                }
                _Attributes = new NetFieldCollection();
                if (structure.Attributes != null)
                {
                    _Attributes.Set(structure.Attributes);
                }
            }
            catch (Exception ex)
            {
                LOG("Error --> IStructure --> ID:" + structure.Id + " --> " + ex.Message);
                throw;
            }
        }

        internal IStructure ToCOM()
        {
            try
            {
                CStructure Structure = new CStructureClass();
                Structure.Name = _Name;
                // An empty field collection is set first as a default. It stays in place only when
                // _FieldCollection is null, for example on an instance never filled by Set;
                // otherwise the converted collection replaces it.
                Structure.FieldCollection = new CFieldCollection();
                if (_FieldCollection != null)
                {
                    Structure.FieldCollection = _FieldCollection.ToCOM();
                }
                if (_Attributes != null)
                {
                    // Attributes are assigned only when present. On an instance never filled by
                    // Set, Structure.Attributes stays unset.
                    Structure.Attributes = _Attributes.ToCOM();
                }

                return Structure;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void Serialize(string path)
        {
            base.Serialize(path);
        }

        public new IStructure DeSerialize(string path)
        {
            return base.DeSerialize(path);
        }
    }

    #endregion
}
