/*
 * Declares the COM interfaces through which .NET code drives the PDFCreator type library. Each
 * pair such as _clsTools and clsTools shares one GUID. The underscored interface carries the
 * members, and the plain one adds CoClassAttribute, so C# `new clsTools()` creates clsToolsClass
 * and returns it typed as the interface. clsPDFCreator joins the method interface _clsPDFCreator
 * with the eReady/eError events. A caller can therefore call methods and subscribe to events on
 * one reference.
 */
namespace PDFCreator
{
    using System;
    using System.Runtime.InteropServices;

    // Interfaces of the PDFCreator type library that the classes in Interop.PDFCreator.cs implement
    // and that QSPDFCreator (004) calls; only the members those use. The GUIDs are this interop's own.

    [GuidAttribute("F1EBE2F3-3B4E-4BB0-89A8-8FCF0B416F72")]
    [ComImportAttribute()]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _clsTools
    {
        /// <summary>
        /// A DispId is scoped to its interface, so _clsTools and _clsUpdate can both use the same
        /// value for their first member without clashing.
        /// </summary>
        [DispIdAttribute(1610809344)]
        int cOpenFileDialog(
            [In()] [MarshalAs(UnmanagedType.Struct)] [Out()] ref object files,
            [In(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] string InitFilename,
            [In(), Optional()] [MarshalAs(UnmanagedType.BStr)] string Filter,
            [In(), Optional(), DefaultParameterValue("*.*")] [MarshalAs(UnmanagedType.BStr)] string DefaultFileExtension,
            [In(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] string InitDir,
            [In(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] string DialogTitle,
            [In(), Optional()] int Flags,
            [In()] int hwnd = 0,
            [In()] int FilterIndex = 1);

        [DispIdAttribute(1610809345)]
        int cSaveFileDialog(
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
    /// Adds no members; it exists so the CoClassAttribute lets `new clsTools()` create
    /// clsToolsClass.
    /// </summary>
    [GuidAttribute("F1EBE2F3-3B4E-4BB0-89A8-8FCF0B416F72")]
    [ComImportAttribute()]
    [CoClassAttribute(typeof(clsToolsClass))]
    public interface clsTools : _clsTools
    {
    }

    [GuidAttribute("39528879-882C-485C-AB38-914B27FB71D0")]
    [ComImportAttribute()]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _clsUpdate
    {
        [DispIdAttribute(1610809344)]
        void CheckForUpdates([In(), Out(), Optional(), DefaultParameterValue(false)] ref bool ShowMessageNoNewUpdates);
    }

    /// <summary>
    /// Same pattern as clsTools: the GUID matches _clsUpdate, and `new clsUpdate()` creates
    /// clsUpdateClass.
    /// </summary>
    [GuidAttribute("39528879-882C-485C-AB38-914B27FB71D0")]
    [ComImportAttribute()]
    [CoClassAttribute(typeof(clsUpdateClass))]
    public interface clsUpdate : _clsUpdate
    {
    }

    [GuidAttribute("D5D00998-A65B-4360-BF8B-BC7CFE99D328")]
    [ComImportAttribute()]
    public interface clsPDFCreatorError
    {
        string Description { get; set; }
    }

    [GuidAttribute("679F37B3-8555-472B-8A62-E866439598E1")]
    [ComImportAttribute()]
    public interface clsPDFCreatorOptions
    {
        /// <summary>
        /// These properties are int rather than bool, so callers pass numbers (for example 1 to
        /// switch autosave on) instead of true or false.
        /// </summary>
        int UseAutosave { get; set; }
        int UseAutosaveDirectory { get; set; }
        string AutosaveDirectory { get; set; }
        int AutosaveFormat { get; set; }
        int TIFFResolution { get; set; }
        string AutosaveFilename { get; set; }
    }

    [GuidAttribute("4B2F9E5A-2596-4446-A278-BD1C9D14523E")]
    [ComImportAttribute()]
    public interface _clsPDFCreator
    {
        /// <summary>
        /// In a ComImport interface, the order of members fixes their slots in the COM table.
        /// Reordering or inserting members here would make calls land on the wrong method.
        /// </summary>
        clsPDFCreatorError cError { get; }
        bool cPrinterStop { get; set; }
        clsPDFCreatorOptions cOptions { get; set; }
        string cDefaultPrinter { get; set; }
        bool cProgramIsRunning { get; }
        void cClearCache();
        bool cIsPrintable([In()] [MarshalAs(UnmanagedType.BStr)] string filename);
        void cPrintFile([In()] [MarshalAs(UnmanagedType.BStr)] string filename);
        void cCombineAll();
        bool cClose();
        /// <summary>
        /// Params and ForceInitialize are optional, so cStart() can be called bare and gets "" and
        /// false.
        /// </summary>
        bool cStart([In(), Optional(), DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] string Params, [In(), Optional(), DefaultParameterValue(false)] bool ForceInitialize);
    }

    /// <summary>
    /// Both events take no arguments. A handler learns the details of an error by reading
    /// cError.Description on the same object.
    /// </summary>
    public delegate void __clsPDFCreator_eReadyEventHandler();
    public delegate void __clsPDFCreator_eErrorEventHandler();

    public interface __clsPDFCreator_Event
    {
        event __clsPDFCreator_eReadyEventHandler eReady;
        event __clsPDFCreator_eErrorEventHandler eError;
    }

    /// <summary>
    /// Declares no members of its own; it only combines the method and event interfaces under
    /// _clsPDFCreator's GUID.
    /// </summary>
    [GuidAttribute("4B2F9E5A-2596-4446-A278-BD1C9D14523E")]
    [ComImportAttribute()]
    public interface clsPDFCreator : _clsPDFCreator, __clsPDFCreator_Event
    {
    }
}
