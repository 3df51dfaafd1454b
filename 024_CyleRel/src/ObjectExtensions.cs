using Microsoft.Win32;
using SolidEdgeFramework;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using XPlmComConnector;
using XPlmEdgeBarActiveXControl;
using SolidEdgeAssembly;
using SolidEdgePart;

using XPlmComDataTypes;
using IParameterList = XPlmComDataTypes.IParameterList;
using Globalization = System.Globalization;
using Diagnostics = System.Diagnostics;
using Reflection = System.Reflection;

using XPlmGlobals = BrileTia.XPlmGlobals;
using Marshal = System.Runtime.InteropServices.Marshal;
using Type = System.Type;

namespace CyleRel
{
    public static class ObjectExtensions
    {
        /// <summary>
        /// Check if the object is a COM object to correctly find the
        /// type of the COM object.
        /// </summary>
        public static Type GetInteropType(this object o)
        {
            if (o == null) throw new ArgumentNullException();

            // Check if we are using a CCW that inherits from our interface.
            if (Marshal.IsComObject(o))
            {
                IDispatch dispatch;

                // Try to get the IDispatch from the object.
                dispatch = o as IDispatch;
                if (dispatch != null)
                {

                    var typeLib = (System.Runtime.InteropServices.ComTypes.ITypeLib)null;
                    var typeInfo = dispatch.GetTypeInfo(0, 0);

                    var typeLibIndex = 0;

                    typeInfo.GetContainingTypeLib(out typeLib, out typeLibIndex);

                    // Typelib and TypeInfo names are always not fully qualified.
                    var typeLibName = Marshal.GetTypeLibName(typeLib);
                    var typeInfoName = Marshal.GetTypeInfoName(typeInfo);

                    // Try to load the type from existing assemblies.
                    string typeFullName = string.Format("{0}.{1}", typeLibName, typeInfoName);

                    var assemblies = AppDomain.CurrentDomain.GetAssemblies();

                    Reflection.Assembly assembly = assemblies.FirstOrDefault(x => x.GetType(typeFullName) != null);
                    if (assembly != null)
                    {
                        return assembly.GetType(typeFullName);
                    }
                }
            }

            // At this point we couldn't figure out a more appropriate
            // type to return so just return the type as if we used o.GetType().
            return o.GetType();
        }


    }
}
