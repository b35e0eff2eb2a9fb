/*
 * Declares two COM-imported classes whose methods have no managed bodies: each call is forwarded
 * to the registered COM object and identified by its DispId. One class exposes an open-file and a
 * save-file dialog call, and the other a single update check. Arguments cross the boundary as BSTR
 * strings, VARIANT objects, integers and a boolean.
 */
namespace PDFCreator
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    /// <summary>
    /// Because of ComImport with this GUID and FCanCreate, `new clsToolsClass()` activates the COM
    /// class with that CLSID; ClassInterfaceType.None means callers reach members through _clsTools
    /// or clsTools.
    /// </summary>
    [GuidAttribute("DA5C354C-CEFD-47AB-96D4-C47AD5E40F96")]
    [ComImportAttribute()]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    public class clsToolsClass : _clsTools, clsTools
    {
        
        /// <summary>
        /// `files` travels by ref as a VARIANT so the COM side can write the selection back; the
        /// other string and int arguments are input only, and Filter and Flags are optional without
        /// a declared default.
        /// </summary>
        [DispIdAttribute(1610809344)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int cOpenFileDialog(
            [In()] [MarshalAs(UnmanagedType.Struct)] [Out()] ref object files, 
            [In(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] string InitFilename, 
            [In(), Optional()] [MarshalAs(UnmanagedType.BStr)] string Filter, 
            [In(), Optional(), DefaultParameterValue("*.*")] [MarshalAs(UnmanagedType.BStr)] string DefaultFileExtension, 
            [In(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] string InitDir, 
            [In(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] string DialogTitle, 
            [In(), Optional()] int Flags, 
            [In()] int hwnd = 0, 
            [In()] int FilterIndex = 1);
        
        /// <summary>
        /// Every parameter here is a ref in/out value, so callers must pass variables and any of
        /// them may come back changed.
        /// </summary>
        [DispIdAttribute(1610809345)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int cSaveFileDialog(
            [In(), Out()] [MarshalAs(UnmanagedType.Struct)] ref object filename, 
            [In(), Out(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] ref string InitFilename, 
            [In(), Out(), Optional()] [MarshalAs(UnmanagedType.BStr)] ref string Filter, 
            [In(), Out(), Optional(), DefaultParameterValue("*.*")] [MarshalAs(UnmanagedType.BStr)] ref string DefaultFileExtension, 
            [In(), Out(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] ref string InitDir, 
            [In(), Out(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] ref string DialogTitle, 
            [In(), Out(), Optional()] ref int Flags, 
            [In(), Out(), Optional(), DefaultParameterValue(0)] ref int hwnd, 
            [In(), Out(), Optional(), DefaultParameterValue(1)] ref int FilterIndex);
    }

    /// <summary>
    /// Follows the same activation pattern as clsToolsClass, with its own CLSID and interfaces.
    /// </summary>
    [GuidAttribute("4BEFEA54-AB6D-4090-B891-6BD5CEB97FE9")]
    [ComImportAttribute()]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    public class clsUpdateClass : _clsUpdate, clsUpdate
    {
        
        /// <summary>
        /// The flag is passed by ref, defaulting to false when omitted, so the callee can write it
        /// back.
        /// </summary>
        [DispIdAttribute(1610809344)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void CheckForUpdates([In(), Out(), Optional(), DefaultParameterValue(false)] ref bool ShowMessageNoNewUpdates);
    }
}
