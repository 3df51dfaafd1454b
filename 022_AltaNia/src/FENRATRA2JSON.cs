/*
 * Turns a named structure of an IXPlmDocument parameter list, along with every structure reached
 * through its Reference fields, into nested Dictionary<string, object> and List<object> values
 * that a JSON serializer can write. Convert, ConvertAsBulkHeader and ConvertAsBulkElement each
 * pair a public entry with a private recursive overload. The entry starts at a root structure with
 * no parent. The overload loads one structure, builds a container from its JSONType attribute,
 * attaches it to the parent container and walks its fields by XType. The output root and the error
 * list pass by reference through every level, so the first container created becomes the root and
 * all errors collect in one list. Convert2 instead copies an already nested field tree by its
 * XType, without looking up structures.
 */
using System.Collections.Generic;
using XPlmComDataTypes;
using System.Web.Script.Serialization;

namespace AltaNia
{
    /// <summary>
    /// Holds no fields, so calls share nothing beyond their ref parameters and the documents they
    /// read and change.
    /// </summary>
    public class FENRATRA2JSON
    {
        /// <summary>
        /// Converts all fields in a given structure to one big JSON Object or Array.
        /// All References to Sub-Structures will be followed recursively and added as well (in JSON object order).
        /// </summary>
        /// <param name="pInput">IXPlmDocument</param>
        /// <param name="pOutput">Return Value (can be Dictionary or List) Warning: Never make the references different accessors, always take 'object' since it will be typecast by the function.</param>
        /// <param name="errorMessages">List of all errors occured during conversion</param>
        /// <param name="structureName">Structure to Convert</param>
        public static void Convert(IXPlmDocument pInput, ref object pOutput, ref List<string> errorMessages, string structureName = "JSON_INIT")
        { Convert(pInput, ref pOutput, ref errorMessages, FenraTraWebType.None, null, structureName); }
        /// <summary>
        /// Works depth-first. Fields are handled in collection order, and a Reference field
        /// converts its whole sub-structure before the next field is read, so keys and array items
        /// keep the order of the fields. lastChildType and lastChildValue describe the parent
        /// container; the root call passes None and null.
        /// </summary>
        private static void Convert(IXPlmDocument pInput,       //Converter Main Input
                                    ref object rootValue,
                                    ref List<string> errorMessages, //Error List Reference
                                    FenraTraWebType lastChildType,  //Last Child Object Argument
                                    object lastChildValue,      //Last Child Reference Argument
                                    string structureName = "JSON_INIT") //Structure to convert
        {
            // A null list is replaced here, and because the parameter is by ref the caller then
            // sees the new list; every recursive call receives that same list.
            if (errorMessages == null) { errorMessages = new List<string>(); }      //Create List if it not exists

            //Call paramater init
            object jsonStructure = null;
            IStructure structure = null;

            //Load Structure
            structure = pInput.ParameterList.getStructure(structureName);
            // A missing structure ends this call without an error entry, so a Reference naming an
            // unknown structure simply adds nothing; both bulk variants log this case instead.
            if (structure == null) { return; }                                      //If NULL, return => Invalid references will not be processed and skipped.

            //Read Attributes
            if (structure.Attributes == null) { errorMessages.Add("No attributes found in Structure " + structureName); return; }
            // The value is lower-cased so that 'OBJECT', 'Object' and 'object' all match the enum
            // member Object below.
            string jsonTypeName = structure.Attributes.getItemByName2("JSONType").ToLower();
            FenraTraWebType webtype = FenraTraWebType.None;
            // Compares every enum name with the attribute value, both lower-cased, and keeps the
            // first match.
            foreach (FenraTraWebType x in (FenraTraWebType[])System.Enum.GetValues(typeof(FenraTraWebType)))
            { if (x.ToString().ToLower() == jsonTypeName) { webtype = x; break; } }         //Parse enum
            // A value of 'none' matches None and is rejected like an unknown type, so the whole
            // structure, with all its fields and references, is skipped.
            if (webtype == FenraTraWebType.None) { errorMessages.Add("Attribute 'JSONType' in Structure " + structureName + " not found or unknown."); return; }

            //Creating new object
            switch (webtype)
            {
                // Only Object and Array reach this switch, since None was rejected above; the
                // container exists before any field is read so that references can attach into it.
                case FenraTraWebType.Object: jsonStructure = new Dictionary<string, object>(); break;
                case FenraTraWebType.Array: jsonStructure = new List<object>(); break;
            }
            // rootValue is shared by ref through the recursion, so only the first container
            // created becomes the root; deeper containers reach the result only through their
            // parents. A caller that passes a non-null pOutput keeps that object, and the top
            // structure is not attached to it because the top call has no parent.
            if (rootValue == null) { rootValue = jsonStructure; }                       //If not already exists, insert rootValue as Root Element for JSON

            //Adding to parent object
            if (lastChildValue != null)
            {
                // An object parent stores the child under the referenced structure's name, so two
                // references to the same structure in one object parent make Dictionary.Add throw;
                // an array parent just appends, so repeats are allowed there.
                if (lastChildType == FenraTraWebType.Object) { ((Dictionary<string, object>)lastChildValue).Add(structureName, jsonStructure); }
                if (lastChildType == FenraTraWebType.Array) { ((List<object>)lastChildValue).Add(jsonStructure); }
            }



            //Structure Read
            foreach (IField x in structure.FieldCollection)
            {
                // Unlike an unknown XType, which skips one field, a field without attributes ends
                // this structure. Later fields and references are not read, while values already
                // added stay in the container.
                if (x.Attributes == null) { errorMessages.Add("Field " + x.Name + " in Structure " + structureName + " has no attributes."); return; }
                // Each field carries its own XType, matched the same way as JSONType; for example
                // 'BOOLEAN' and 'bool' map to Boolean and Bool, which are handled alike below.
                string xTypeName = x.Attributes.getItemByName2("XType").ToLower();
                XType xtype = XType.None;
                foreach (XType y in (XType[])System.Enum.GetValues(typeof(XType)))
                { if (y.ToString().ToLower() == xTypeName) { xtype = y; break; } }         //Parse enum
                if (xtype == XType.None) { errorMessages.Add("Attribute 'XType' in Field " + x.Name + " in Structure " + structureName + " not found or unknown. Item skipped."); continue; }

                //Mid Processing
                if (xtype != XType.Reference)
                {
                    //Check if Key has a preset (if exists)
                    IField defaultValueAttribute = x.Attributes.getItemByName("XDefaultValueIfEmpty");
                    // The default and remove-if-empty steps apply only to value fields; Reference
                    // fields are never defaulted or filtered.
                    if (defaultValueAttribute != null)
                    {
                        // The default is written into the field itself before its type is parsed,
                        // so an empty field with XDefaultValueIfEmpty '0' is then parsed as the
                        // number 0.
                        if (string.IsNullOrWhiteSpace(x.StringValue)) { x.Value = defaultValueAttribute.StringValue; }
                        // Removing the attribute changes the input document: a second conversion
                        // of the same document no longer finds it, while the default already
                        // written into the value stays.
                        x.Attributes.RemoveByName("XDefaultValueIfEmpty");          //Remove Attribute from processing list.
                    }


                    //Check if Item exists (if empty, deny)
                    IField removeIfEmptyAttribute = x.Attributes.getItemByName("XRemoveFieldIfEmpty");
                    // Runs after the default step, so a field that just received a default is no
                    // longer empty and is kept. Only 'true' or '1', in any letter case, drops a
                    // blank field; a value such as 'yes' keeps it.
                    if (removeIfEmptyAttribute != null)
                    {
                        x.Attributes.RemoveByName("XRemoveFieldIfEmpty");           //Remove Attribute from processing list.

                        //Empty Check
                        if (removeIfEmptyAttribute.StringValue.ToLower() == "true" || removeIfEmptyAttribute.StringValue.ToLower() == "1")
                        { if (string.IsNullOrWhiteSpace(x.StringValue)) { continue; } }
                    }
                }


                // Each case writes into this structure's container: an Object structure keys the
                // value by field name, and an Array structure appends it and drops the name. Two
                // fields with the same name in an Object structure make Dictionary.Add throw.
                switch (xtype)
                {
                    //Reference and call sub structure
                    case XType.Reference:
                        // The name mismatch is only logged; the reference is still followed below,
                        // with the field's value taken as the structure name.
                        if (x.Name.ToLower() != "structure") { errorMessages.Add("Reference Error in Field " + x.Name + " in Structure " + structureName); }   //Report Internal Structure Error => Field is not the name "STRUCTURE"
                        // Passes this structure's type and container as the parent, and the same
                        // root and error list by ref, so the child attaches itself here and its
                        // errors join the shared list.
                        Convert(pInput, ref rootValue, ref errorMessages, webtype, jsonStructure, x.StringValue); //Call sub
                        break;

                    case XType.String:
                        string str = x.StringValue;

                        //Format String Apply
                        string formatString = x.Attributes.getItemByName2("ValueFormatString");
                        // Every literal \X\ in the format is replaced with the value: format
                        // 'ID-\X\' with value '42' gives 'ID-42'. A format without \X\ replaces
                        // the value entirely.
                        if (!string.IsNullOrWhiteSpace(formatString)) { str = formatString.Replace(@"\X\", str); }

                        // Runs after formatting, so an empty value with format '\X\ kg' becomes '
                        // kg' and not null. Blank results become JSON null, and only the exact
                        // text 'JSON:WhiteSpace' yields an empty string.
                        if (string.IsNullOrWhiteSpace(str)) { str = null; }                                 //Convert EMPTY Values to NULL
                        else if (str == "JSON:WhiteSpace") { str = ""; }                                    //Return an Empty String Value if whitespace is identified as Value  

                        if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, str); }
                        if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(str); }
                        break;

                    case XType.Int64:
                    case XType.Int32:
                        long lout;
                        // Int32 and Int64 both parse to long, so an Int32 field also accepts
                        // '3000000000'. Text that fails, an empty value included, adds no entry
                        // and only logs an error.
                        if (long.TryParse(x.StringValue, out lout))
                        {
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, lout); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(lout); }
                        }
                        else { errorMessages.Add("Parsing Error Int64 in Field " + x.Name + " in Structure " + structureName); }
                        break;
                    case XType.Double:
                        double dout;
                        // double.TryParse uses the current culture, so whether a value with a
                        // decimal comma or point is read as intended depends on the thread's
                        // culture; on failure the field is left out and an error is logged.
                        if (double.TryParse(x.StringValue, out dout))
                        {
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, dout); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(dout); }
                        }
                        else { errorMessages.Add("Parsing Error Double in Field " + x.Name + " in Structure " + structureName); }

                        break;
                    case XType.Bool:
                    case XType.Boolean:
                        bool bout;
                        // bool.TryParse accepts only 'true' or 'false', in any letter case and
                        // with surrounding white space; '1' or 'yes' fail and the field is left
                        // out.
                        if (bool.TryParse(x.StringValue, out bout))
                        {
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, bout); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(bout); }
                        }
                        else { errorMessages.Add("Parsing Error Bool in Field " + x.Name + " in Structure " + structureName); }
                        break;
                    // Writes a JSON null whatever the field's value is.
                    case XType.NULL:
                        if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, null); }
                        if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(null); }
                        break;

                    case XType.Inject:
                        // A new serializer is created for each Inject field. DeserializeObject
                        // turns JSON objects into Dictionary<string, object> and arrays into
                        // object[], so the text is embedded as structured data rather than as a
                        // string.
                        JavaScriptSerializer jscript = new JavaScriptSerializer();
                        try
                        {
                            string strinput = x.StringValue;
                            if (!string.IsNullOrWhiteSpace(strinput))
                            {
                                // An exception from deserializing or from adding lands in the
                                // catch below, and in that case the field is left out.
                                object obj = jscript.DeserializeObject(strinput);
                                if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, obj); }
                                if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(obj); }
                            }
                            else
                            {
                                // Blank text becomes a JSON null instead of being parsed.
                                if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, null); }
                                if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(null); }
                            }
                        }
                        catch (System.Exception)
                        {
                            errorMessages.Add("Parsing Error INJECT in Field " + x.Name + " in Structure " + structureName);
                        }
                        break;

                }
            }
        }

        /// <summary>
        /// Converts a given structure and its fields to a single bulk header element (Array or Dictionary)
        /// </summary>
        /// <param name="pInput">IXPlmDocument</param>
        /// <param name="pOutput">Return Value (can be Dictionary or List) Warning: Never make the references different accessors, always take 'object' since it will be typecast by the function.</param>
        /// <param name="errorMessages">List of all errors occured during conversion</param>
        /// <param name="structureName">Structure to Convert</param>
        public static void ConvertAsBulkHeader(IXPlmDocument pInput, ref object pOutput, ref List<string> errorMessages, string structureName = "JSON_INIT")
        { ConvertAsBulkHeader(pInput, ref pOutput, ref errorMessages, FenraTraWebType.None, null, structureName); }
        /// <summary>
        /// Same walk as Convert, but containers are built and values written only for structures
        /// whose IsBulkElement attribute is 'false'. Every other structure is passed through, and
        /// its references are still followed.
        /// </summary>
        private static void ConvertAsBulkHeader(IXPlmDocument pInput,       //Converter Main Input
                                    ref object rootValue,
                                    ref List<string> errorMessages, //Error List Reference
                                    FenraTraWebType lastChildType,  //Last Child Object Argument
                                    object lastChildValue,      //Last Child Reference Argument
                                    string structureName = "JSON_INIT") //Structure to convert
        {
            if (errorMessages == null) { errorMessages = new List<string>(); }      //Create List if it not exists

            //Call paramater init
            object jsonStructure = null;
            IStructure structure = null;

            //Load Structure
            structure = pInput.ParameterList.getStructure(structureName);
            // Unlike Convert, a missing structure, such as an unknown Reference target, is logged
            // here.
            if (structure == null) { errorMessages.Add("Structure " + structureName + " not found."); return; }                       //If NULL, return => Invalid references will not be processed and skipped.

            //Read Attributes
            if (structure.Attributes == null) { errorMessages.Add("No attributes found in Structure " + structureName); return; }

            bool isBulkElement = true;
            // Any value other than 'false', in any letter case, leaves the structure marked as a
            // bulk element.
            if (structure.Attributes.getItemByName2("IsBulkElement").ToLower() == "false") { isBulkElement = false; }

            string jsonTypeName = structure.Attributes.getItemByName2("JSONType").ToLower();
            FenraTraWebType webtype = FenraTraWebType.None;
            foreach (FenraTraWebType x in (FenraTraWebType[])System.Enum.GetValues(typeof(FenraTraWebType)))
            { if (x.ToString().ToLower() == jsonTypeName) { webtype = x; break; } }         //Parse enum
            if (webtype == FenraTraWebType.None) { errorMessages.Add("Attribute 'JSONType' in Structure " + structureName + " not found or unknown."); return; }

            //Creating new object
            if (!isBulkElement)
            {
                // Skipped for bulk structures, which leaves jsonStructure null. Their referenced
                // children then get null as parent, so a non-bulk child is attached nowhere unless
                // it becomes rootValue as the first container created.
                switch (webtype)
                {
                    case FenraTraWebType.Object: jsonStructure = new Dictionary<string, object>(); break;
                    case FenraTraWebType.Array: jsonStructure = new List<object>(); break;
                }
                if (rootValue == null) { rootValue = jsonStructure; }                       //If not already exists, insert rootValue as Root Element for JSON

                //Adding to parent object
                if (lastChildValue != null)
                {
                    if (lastChildType == FenraTraWebType.Object) { ((Dictionary<string, object>)lastChildValue).Add(structureName, jsonStructure); }
                    if (lastChildType == FenraTraWebType.Array) { ((List<object>)lastChildValue).Add(jsonStructure); }
                }
            }



            //Structure Read
            foreach (IField x in structure.FieldCollection)
            {
                if (x.Attributes == null) { errorMessages.Add("Field " + x.Name + " in Structure " + structureName + " has no attributes."); return; }
                string xTypeName = x.Attributes.getItemByName2("XType").ToLower();
                XType xtype = XType.None;
                foreach (XType y in (XType[])System.Enum.GetValues(typeof(XType)))
                { if (y.ToString().ToLower() == xTypeName) { xtype = y; break; } }         //Parse enum
                if (xtype == XType.None) { errorMessages.Add("Attribute 'XType' in Field " + x.Name + " in Structure " + structureName + " not found or unknown. Item skipped."); continue; }

                // Neither bulk variant reads XDefaultValueIfEmpty or XRemoveFieldIfEmpty; fields
                // go straight from type parsing to output.
                switch (xtype)
                {
                    //Reference and call sub structure
                    case XType.Reference:
                        if (x.Name.ToLower() != "structure") { errorMessages.Add("Reference Error in Field " + x.Name + " in Structure " + structureName); }   //Report Internal Structure Error => Field is not the name "STRUCTURE"
                        // Followed even when this structure is a bulk element, so non-bulk
                        // structures nested below bulk ones are still reached.
                        ConvertAsBulkHeader(pInput, ref rootValue, ref errorMessages, webtype, jsonStructure, x.StringValue);                    //Call sub
                        break;

                    case XType.String:
                        // continue moves on to the next field of the foreach, and it also keeps
                        // the code from casting the null container of a bulk structure.
                        if (isBulkElement) { continue; }

                        string str = x.StringValue;

                        //Format String Apply
                        string formatString = x.Attributes.getItemByName2("ValueFormatString");
                        // Unlike Convert, a blank result is not turned into null and
                        // 'JSON:WhiteSpace' is not recognised, so an empty value is written as it
                        // is.
                        if (!string.IsNullOrWhiteSpace(formatString)) { str = formatString.Replace(@"\X\", str); }

                        if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, str); }
                        if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(str); }
                        break;

                    case XType.Int64:
                    case XType.Int32:
                        if (isBulkElement) { continue; }
                        long lout;
                        if (long.TryParse(x.StringValue, out lout))
                        {
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, lout); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(lout); }
                        }
                        else { errorMessages.Add("Parsing Error Int64 in Field " + x.Name + " in Structure " + structureName); }
                        break;
                    case XType.Double:
                        if (isBulkElement) { continue; }
                        double dout;
                        if (double.TryParse(x.StringValue, out dout))
                        {
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, dout); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(dout); }
                        }
                        else { errorMessages.Add("Parsing Error Double in Field " + x.Name + " in Structure " + structureName); }
                        break;
                    case XType.Bool:
                    case XType.Boolean:
                        if (isBulkElement) { continue; }
                        bool bout;
                        if (bool.TryParse(x.StringValue, out bout))
                        {
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, bout); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(bout); }
                        }
                        else { errorMessages.Add("Parsing Error Bool in Field " + x.Name + " in Structure " + structureName); }
                        break;
                    case XType.NULL:
                        if (isBulkElement) { continue; }
                        if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, null); }
                        if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(null); }
                        break;
                    case XType.Inject:
                        if (isBulkElement) { continue; }
                        try
                        {
                            // Same rules as the Inject case in Convert: blank text becomes null,
                            // and a deserializing error is caught, logged, and leaves the field
                            // out.
                            object obj = string.IsNullOrWhiteSpace(x.StringValue) ? null : new JavaScriptSerializer().DeserializeObject(x.StringValue);
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, obj); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(obj); }
                        }
                        catch (System.Exception) { errorMessages.Add("Parsing Error INJECT in Field " + x.Name + " in Structure " + structureName); }
                        break;
                }
            }
        }

        /// <summary>
        /// Converts a given structure and its fields to a single bulk element (Array or Dictionary)
        /// </summary>
        /// <param name="pInput">IXPlmDocument</param>
        /// <param name="pOutput">Return Value (can be Dictionary or List) Warning: Never make the references different accessors, always take 'object' since it will be typecast by the function.</param>
        /// <param name="errorMessages">List of all errors occured during conversion</param>
        /// <param name="structureName">Structure to Convert</param>
        public static void ConvertAsBulkElement(IXPlmDocument pInput, ref object pOutput, ref List<string> errorMessages, string structureName = "JSON_INIT")
        { ConvertAsBulkElement(pInput, ref pOutput, ref errorMessages, FenraTraWebType.None, null, structureName); }
        /// <summary>
        /// Mirror of ConvertAsBulkHeader. Containers are built and values written only for
        /// structures not marked IsBulkElement 'false', so each structure's values go to exactly
        /// one of the two outputs.
        /// </summary>
        private static void ConvertAsBulkElement(IXPlmDocument pInput,       //Converter Main Input
                                    ref object rootValue,
                                    ref List<string> errorMessages, //Error List Reference
                                    FenraTraWebType lastChildType,  //Last Child Object Argument
                                    object lastChildValue,      //Last Child Reference Argument
                                    string structureName = "JSON_INIT") //Structure to convert
        {
            if (errorMessages == null) { errorMessages = new List<string>(); }      //Create List if it not exists

            //Call paramater init
            object jsonStructure = null;
            IStructure structure = null;

            //Load Structure
            structure = pInput.ParameterList.getStructure(structureName);
            if (structure == null) { errorMessages.Add("Structure " + structureName + " not found."); return; }                       //If NULL, return => Invalid references will not be processed and skipped.

            //Read Attributes
            if (structure.Attributes == null) { errorMessages.Add("No attributes found in Structure " + structureName); return; }

            bool isBulkElement = true;
            if (structure.Attributes.getItemByName2("IsBulkElement").ToLower() == "false") { isBulkElement = false; }

            string jsonTypeName = structure.Attributes.getItemByName2("JSONType").ToLower();
            FenraTraWebType webtype = FenraTraWebType.None;
            foreach (FenraTraWebType x in (FenraTraWebType[])System.Enum.GetValues(typeof(FenraTraWebType)))
            { if (x.ToString().ToLower() == jsonTypeName) { webtype = x; break; } }         //Parse enum
            if (webtype == FenraTraWebType.None) { errorMessages.Add("Attribute 'JSONType' in Structure " + structureName + " not found or unknown."); return; }

            //Creating new object
            if (isBulkElement)
            {
                // Non-bulk structures leave jsonStructure null here, so bulk structures they
                // reference attach to no parent and are kept only if one of them becomes
                // rootValue.
                switch (webtype)
                {
                    case FenraTraWebType.Object: jsonStructure = new Dictionary<string, object>(); break;
                    case FenraTraWebType.Array: jsonStructure = new List<object>(); break;
                }
                if (rootValue == null) { rootValue = jsonStructure; }                       //If not already exists, insert rootValue as Root Element for JSON

                //Adding to parent object
                if (lastChildValue != null)
                {
                    if (lastChildType == FenraTraWebType.Object) { ((Dictionary<string, object>)lastChildValue).Add(structureName, jsonStructure); }
                    if (lastChildType == FenraTraWebType.Array) { ((List<object>)lastChildValue).Add(jsonStructure); }
                }
            }



            //Structure Read
            foreach (IField x in structure.FieldCollection)
            {
                if (x.Attributes == null) { errorMessages.Add("Field " + x.Name + " in Structure " + structureName + " has no attributes."); return; }
                string xTypeName = x.Attributes.getItemByName2("XType").ToLower();
                XType xtype = XType.None;
                foreach (XType y in (XType[])System.Enum.GetValues(typeof(XType)))
                { if (y.ToString().ToLower() == xTypeName) { xtype = y; break; } }         //Parse enum
                if (xtype == XType.None) { errorMessages.Add("Attribute 'XType' in Field " + x.Name + " in Structure " + structureName + " not found or unknown. Item skipped."); continue; }

                switch (xtype)
                {
                    //Reference and call sub structure
                    case XType.Reference:
                        if (x.Name.ToLower() != "structure") { errorMessages.Add("Reference Error in Field " + x.Name + " in Structure " + structureName); }   //Report Internal Structure Error => Field is not the name "STRUCTURE"
                        // Followed for non-bulk structures too, so bulk structures nested anywhere
                        // below are reached.
                        ConvertAsBulkElement(pInput, ref rootValue, ref errorMessages, webtype, jsonStructure, x.StringValue); //Call sub
                        break;

                    case XType.String:
                        // The inverse of the test in ConvertAsBulkHeader: values of non-bulk
                        // structures are skipped.
                        if (!isBulkElement) { continue; }

                        string str = x.StringValue;

                        //Format String Apply
                        string formatString = x.Attributes.getItemByName2("ValueFormatString");
                        // Formatting works as in Convert, but blank values are kept as they are
                        // rather than turned into null.
                        if (!string.IsNullOrWhiteSpace(formatString)) { str = formatString.Replace(@"\X\", str); }

                        if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, str); }
                        if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(str); }
                        break;

                    case XType.Int64:
                    case XType.Int32:
                        if (!isBulkElement) { continue; }
                        long lout;
                        if (long.TryParse(x.StringValue, out lout))
                        {
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, lout); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(lout); }
                        }
                        else { errorMessages.Add("Parsing Error Int64 in Field " + x.Name + " in Structure " + structureName); }
                        break;
                    case XType.Double:
                        if (!isBulkElement) { continue; }
                        double dout;
                        if (double.TryParse(x.StringValue, out dout))
                        {
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, dout); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(dout); }
                        }
                        else { errorMessages.Add("Parsing Error Double in Field " + x.Name + " in Structure " + structureName); }
                        break;
                    case XType.Bool:
                    case XType.Boolean:
                        if (!isBulkElement) { continue; }
                        bool bout;
                        if (bool.TryParse(x.StringValue, out bout))
                        {
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, bout); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(bout); }
                        }
                        else { errorMessages.Add("Parsing Error Bool in Field " + x.Name + " in Structure " + structureName); }
                        break;
                    case XType.NULL:
                        if (!isBulkElement) { continue; }
                        if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, null); }
                        if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(null); }
                        break;
                    case XType.Inject:
                        if (!isBulkElement) { continue; }
                        try
                        {
                            object obj = string.IsNullOrWhiteSpace(x.StringValue) ? null : new JavaScriptSerializer().DeserializeObject(x.StringValue);
                            if (webtype == FenraTraWebType.Object) { ((Dictionary<string, object>)jsonStructure).Add(x.Name, obj); }
                            if (webtype == FenraTraWebType.Array) { ((List<object>)jsonStructure).Add(obj); }
                        }
                        catch (System.Exception) { errorMessages.Add("Parsing Error INJECT in Field " + x.Name + " in Structure " + structureName); }
                        break;
                }
            }
        }




        /// <summary>
        /// Complex conversion with direct access of provided IXPlmDocument. Limited, but able to process any complex configuration
        /// It just converts any IXPlmDocument contents a little more structured.
        /// </summary>
        /// <param name="pInput">IField as Input, not the IXPlmDocument itself. Set the field to your required structure name!</param>
        /// <param name="pOutput">Output object. </param>
        public static void Convert2(IField pInput, ref object pOutput)
        {
            // Only the field's own XType decides the shape: 'fieldcollection' gives a dictionary
            // and 'documentcollection' a list. Any other value leaves pOutput unchanged. No
            // structure is looked up and no errors are collected.
            string pXType = pInput.Attributes.getItemByName2("XType").ToLower();
            switch (pXType)
            {
                case "fieldcollection":
                    // The field's Value is cast to the collection type that its XType names, so
                    // the two must agree or the cast throws.
                    pOutput = ConvertJSONObject((IFieldCollection)pInput.Value);
                    break;
                case "documentcollection":
                    pOutput = ConvertJSONArray((IXPlmDocumentCollection)pInput.Value);
                    break;
            }
        }

        /// <summary>
        /// Recursive function. Called by Convert2() if child fields are found.
        /// </summary>
        /// <param name="pInput"></param>
        /// <returns></returns>
        private static object ConvertJSONArray(IXPlmDocumentCollection pInput)
        {
            // Recurses together with ConvertJSONObject, each calling the other for nested
            // collection fields; fields of other types end the recursion.
            var list = new List<object>();

            //Array Mode
            foreach (object x in pInput)
            {
                // Fields of all documents go into one flat list in order, not one list per
                // document: two documents with three fields each give six items.
                foreach (IField y in ((IXPlmDocument)x).ParameterList.FieldCollection)
                {
                    // The same XType test as in Convert2 decides whether a field is converted
                    // further or copied.
                    switch (y.Attributes.getItemByName2("XType").ToLower())
                    {
                        case "fieldcollection":
                            list.Add(ConvertJSONObject((IFieldCollection)y.Value));
                            break;
                        case "documentcollection":
                            list.Add(ConvertJSONArray((IXPlmDocumentCollection)y.Value));
                            break;
                        default:
                            // Other XType values copy the raw Value with no parsing or conversion.
                            list.Add(y.Value);
                            break;
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Recursive function. Called by Convert2() if child fields are found.
        /// </summary>
        /// <param name="pInput"></param>
        /// <returns></returns>
        private static object ConvertJSONObject(IFieldCollection pInput)
        {
            // Keys follow field names. When names repeat, the first field wins and later ones are
            // skipped, so duplicates do not make Dictionary.Add throw.
            var dic = new Dictionary<string, object>();
            foreach (IField x in pInput)
            {
                switch (x.Attributes.getItemByName2("XType").ToLower())
                {
                    case "fieldcollection":
                        // Checked before converting, so a duplicate's nested collection is not
                        // converted at all.
                        if (dic.ContainsKey(x.Name)) { continue; }
                        dic.Add(x.Name, ConvertJSONObject((IFieldCollection)x.Value));
                        break;
                    case "documentcollection":
                        if (dic.ContainsKey(x.Name)) { continue; }
                        dic.Add(x.Name, ConvertJSONArray((IXPlmDocumentCollection)x.Value));
                        break;
                    default:
                        if (!dic.ContainsKey(x.Name))
                        { dic.Add(x.Name, x.Value); }
                        break;
                }
            }
            return dic;
        }
    }
}
