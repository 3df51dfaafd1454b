/*
 * Declares a late-bound COM interface that manages predefined relation groups and the captured
 * relations inside them. Every member is invoked through IDispatch by its DispId, so each number
 * must match the server's member and declaration order has no effect. AddPredefineRelationGroup
 * returns a uint, and nearly every other group method takes that same type as nGroupId to pick a
 * group. Within a group, relations are addressed by an int index alongside GetRelationCount. They
 * are read and written with GetRelationData and SetRelationData, appended with the Add*Relation
 * calls, and removed with DeleteRelation.
 */
namespace SolidEdge.Framework.Interop
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ComImport plus the Guid lets the runtime wrap an existing COM object as this interface.
    /// InterfaceIsIDispatch routes each call through IDispatch::Invoke using the DispId rather than
    /// a vtable slot.
    /// </summary>
    [ComImport]
    [Guid("89780597-2EEC-47C8-876F-5D87F554F217")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface PredefineRelationProducer
    {
        /// <summary>
        /// DispId 24 is the highest number here, even though this member is declared first. The
        /// result arrives as a bare IDispatch object, so callers must cast it to a usable type
        /// themselves.
        /// </summary>
        [DispId(24)]
        object Application
        {
            [DispId(24)]
            [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }

        /// <summary>
        /// Takes no group id and counts groups across the whole producer. MagneticGroupCount below
        /// narrows that count to one polarity.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int GroupCount();
        
        [DispId(2)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int MagneticGroupCount();

        [DispId(3)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        bool HasAssemblyCaptureFitRelation();
        
        /// <summary>
        /// The polarity argument crosses as its integer from
        /// PredefineRelationGroupPolarityConstants. The returned uint has the same type the other
        /// methods take as nGroupId and as DefaultGroup.
        /// </summary>
        [DispId(4)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        uint AddPredefineRelationGroup(
            [MarshalAs(UnmanagedType.BStr)] string bstrGroupName,
            SolidEdge.Framework.Interop.PredefineRelationGroupPolarityConstants ePolarity,
            bool bSetDefault);

        /// <summary>
        /// The getter and setter share DispId 5, and the dispatch call kind (get or put) tells them
        /// apart. The value is a uint, like the group ids.
        /// </summary>
        [DispId(5)]
        uint DefaultGroup
        {
            [DispId(5)]
            [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
            get;

            [DispId(5)]
            [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
            [param: In]
            set;
        }

        /// <summary>
        /// Takes only a flag with no group id, unlike most other members.
        /// </summary>
        [DispId(6)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SetCaptureFitDefault(
            [In] bool bCaptureFitDefault);
        
        [DispId(7)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ClearDefault();

        /// <summary>
        /// The name crosses as a BSTR, and GetGroupName returns it the same way. Both calls take a
        /// uint group id.
        /// </summary>
        [DispId(8)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SetGroupName(
            [In] uint nGroupId, 
            [In, MarshalAs(UnmanagedType.BStr)] string bstrGroupName);
        
        [DispId(9)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetGroupName(
            [In] uint nGroupId);
        
        /// <summary>
        /// Writes the polarity that GetGroupPolarity reads back for the same group id.
        /// </summary>
        [DispId(10)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SetGroupPolarity(
            [In] uint nGroupId, 
            [In] SolidEdge.Framework.Interop.PredefineRelationGroupPolarityConstants ePolarity);
        
        [DispId(11)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        SolidEdge.Framework.Interop.PredefineRelationGroupPolarityConstants GetGroupPolarity(
            [In] uint nGroupId);
        
        /// <summary>
        /// Counts relations in one group. That count sizes the int indexes that GetRelationData,
        /// SetRelationData and DeleteRelation take for the same group.
        /// </summary>
        [DispId(12)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int GetRelationCount(
            [In] uint nGroupId);
        
        /// <summary>
        /// Takes no group id, unlike GetRelationCount.
        /// </summary>
        [DispId(13)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int GetCaptureFitRelationCount();
        
        /// <summary>
        /// The ids are passed by reference as a uint next to their count, numDeleteGroups.
        /// </summary>
        [DispId(14)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DeleteGroups(
            [In] int numDeleteGroups, [In] ref uint pnDeleteGroupIds);

        /// <summary>
        /// Results come back only through the five out parameters, and the element arrives as an
        /// IDispatch object. The group id and the relation index together select one relation.
        /// </summary>
        [DispId(15)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void GetRelationData(
            [In] uint nGroupId, 
            [In] int nRelationIndex, 
            [Optional, Out, MarshalAs(UnmanagedType.IDispatch)] out object ppElement, 
            [Optional] out SolidEdge.Framework.Interop.CapturedRelationshipTypeConstants pRelationType, 
            [Optional] out SolidEdge.Framework.Interop.CapturedRelationshipOffsetTypeConstants pOffsetType, 
            [Optional] out double pdOffsetOne, 
            [Optional] out double pdOffsetTwo);

        /// <summary>
        /// Takes the same values as GetRelationData, in the same order, but as inputs. This lets
        /// data read from one relation be written back to the same group id and index.
        /// </summary>
        [DispId(16)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SetRelationData(
            [In] uint nGroupId, 
            [In] int nRelationIndex, 
            [In, MarshalAs(UnmanagedType.IDispatch)] object pElement, 
            [In] SolidEdge.Framework.Interop.CapturedRelationshipTypeConstants relationType, 
            [In] SolidEdge.Framework.Interop.CapturedRelationshipOffsetTypeConstants offsetType, 
            [In] double dOffsetOne, 
            [In] double dOffsetTwo);

        /// <summary>
        /// Addresses a relation by group id and index, the same pair that GetRelationData uses.
        /// </summary>
        [DispId(17)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DeleteRelation(
            [In] uint nGroupId, 
            [In] int nRelationIndex);

        /// <summary>
        /// The offset type and both offsets go by reference but are marked In, so the server's
        /// changes are not copied back to the caller. The element is marshalled as IDispatch.
        /// </summary>
        [DispId(18)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void AddMateRelation(
            [In] uint nGroupId, 
            [In, MarshalAs(UnmanagedType.IDispatch)] object pElement, 
            [Optional, In] ref SolidEdge.Framework.Interop.CapturedRelationshipOffsetTypeConstants pOffsetType, 
            [Optional, In] ref double pdOffsetOne, 
            [Optional, In] ref double pdOffsetTwo);

        /// <summary>
        /// Has the same parameter shape as AddMateRelation: a group id, an IDispatch element, then
        /// optional by-reference offset type and two offsets.
        /// </summary>
        [DispId(19)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void AddPlanarRelation(
            [In] uint nGroupId, 
            [In, MarshalAs(UnmanagedType.IDispatch)] object pElement, 
            [Optional, In] ref SolidEdge.Framework.Interop.CapturedRelationshipOffsetTypeConstants pOffsetType, 
            [Optional, In] ref double pdOffsetOne, 
            [Optional, In] ref double pdOffsetTwo);

        /// <summary>
        /// The only Add*Relation call without offset arguments; it takes just the group id and the
        /// element.
        /// </summary>
        [DispId(20)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void AddAxialRelation(
            [In] uint nGroupId, 
            [In, MarshalAs(UnmanagedType.IDispatch)] object pElement);

        /// <summary>
        /// Has the same optional offset type and two in-only ref offsets as AddMateRelation.
        /// </summary>
        [DispId(21)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void AddTangentRelation(
            [In] uint nGroupId, 
            [In, MarshalAs(UnmanagedType.IDispatch)] object pElement, 
            [Optional, In] ref SolidEdge.Framework.Interop.CapturedRelationshipOffsetTypeConstants pOffsetType, 
            [Optional, In] ref double pdOffsetOne, 
            [Optional, In] ref double pdOffsetTwo);

        /// <summary>
        /// Has the same optional offset type and two in-only ref offsets as AddMateRelation.
        /// </summary>
        [DispId(22)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void AddConnectRelation(
            [In] uint nGroupId, 
            [In, MarshalAs(UnmanagedType.IDispatch)] object pElement, 
            [Optional, In] ref SolidEdge.Framework.Interop.CapturedRelationshipOffsetTypeConstants pOffsetType, 
            [Optional, In] ref double pdOffsetOne, 
            [Optional, In] ref double pdOffsetTwo);

        /// <summary>
        /// Has the same optional offset type and two in-only ref offsets as AddMateRelation.
        /// </summary>
        [DispId(23)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void AddParallelRelation(
            [In] uint nGroupId, 
            [In, MarshalAs(UnmanagedType.IDispatch)] object pElement, 
            [Optional, In] ref SolidEdge.Framework.Interop.CapturedRelationshipOffsetTypeConstants pOffsetType, 
            [Optional, In] ref double pdOffsetOne, 
            [Optional, In] ref double pdOffsetTwo);

    }
}
