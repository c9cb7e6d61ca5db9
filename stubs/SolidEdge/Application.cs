// Stand-in for Solid Edge (the host is not rebuilt): the application session kept in memory - its open
// documents, the application events, commands, the material table and the Teamcenter query object.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using SolidEdgeDraft_VALRETIA;
using SolidEdgeStandIn;

namespace SolidEdgeFramework_VALRETIA
{
    public enum DocumentTypeConstants
    {
        igUnknownDocument = 0, igPartDocument = 1, igDraftDocument = 2, igAssemblyDocument = 3, igSheetMetalDocument = 4,
        igSyncPartDocument = 5, igSyncSheetMetalDocument = 6, igSyncAssemblyDocument = 7
    }

    public enum ApplicationGlobalConstants
    {
        /// <summary>The ISO fit table (limits and fits) of the installation.</summary>
        seApplicationGlobalPropertyDefinitions = 1
    }

    /// <summary>What kind of point a key point of an element is.</summary>
    public enum KeyPointType { igKeyPointCorner = 1, igKeyPointMiddle = 2, igKeyPointCenter = 3 }

    public enum eCPDMode { eCPDModeCreate = 0, eCPDModeEdit = 1 }

    public delegate void ISEApplicationEvents_AfterCommandRunEventHandler(int theCommandID);
    public delegate void ISEApplicationEvents_BeforeCommandRunEventHandler(int theCommandID);
    public delegate void ISEApplicationEvents_DocumentEventHandler(object theDocument);
    public delegate void ISEApplicationEvents_BeforeDocumentPrintEventHandler(object theDocument, int hDC, ref double ModelToDC, ref int Rect);

    public interface ISEApplicationEvents_Event
    {
        event ISEApplicationEvents_AfterCommandRunEventHandler AfterCommandRun;
        event ISEApplicationEvents_BeforeCommandRunEventHandler BeforeCommandRun;
        event ISEApplicationEvents_DocumentEventHandler BeforeDocumentSave;
        event ISEApplicationEvents_DocumentEventHandler AfterDocumentSave;
        event ISEApplicationEvents_DocumentEventHandler AfterNewDocumentOpen;
        event ISEApplicationEvents_DocumentEventHandler AfterDocumentOpen;
        event ISEApplicationEvents_DocumentEventHandler BeforeDocumentClose;
        event ISEApplicationEvents_DocumentEventHandler AfterActiveDocumentChange;
        event ISEApplicationEvents_BeforeDocumentPrintEventHandler BeforeDocumentPrint;
    }

    /// <summary>The object behind Application.ApplicationEvents; the session raises its events.</summary>
    public class ApplicationEventSource : ISEApplicationEvents_Event
    {
        public event ISEApplicationEvents_AfterCommandRunEventHandler AfterCommandRun;
        public event ISEApplicationEvents_BeforeCommandRunEventHandler BeforeCommandRun;
        public event ISEApplicationEvents_DocumentEventHandler BeforeDocumentSave;
        public event ISEApplicationEvents_DocumentEventHandler AfterDocumentSave;
        public event ISEApplicationEvents_DocumentEventHandler AfterNewDocumentOpen;
        public event ISEApplicationEvents_DocumentEventHandler AfterDocumentOpen;
        public event ISEApplicationEvents_DocumentEventHandler BeforeDocumentClose;
        public event ISEApplicationEvents_DocumentEventHandler AfterActiveDocumentChange;
        public event ISEApplicationEvents_BeforeDocumentPrintEventHandler BeforeDocumentPrint;

        internal void OnBeforeCommandRun(int id) => Raise(BeforeCommandRun, id);
        internal void OnAfterCommandRun(int id) => Raise(AfterCommandRun, id);
        internal void OnBeforeDocumentSave(object d) => Raise(BeforeDocumentSave, d);
        internal void OnAfterDocumentSave(object d) => Raise(AfterDocumentSave, d);
        internal void OnAfterNewDocumentOpen(object d) => Raise(AfterNewDocumentOpen, d);
        internal void OnAfterDocumentOpen(object d) => Raise(AfterDocumentOpen, d);
        internal void OnBeforeDocumentClose(object d) => Raise(BeforeDocumentClose, d);
        internal void OnAfterActiveDocumentChange(object d) => Raise(AfterActiveDocumentChange, d);

        internal void OnBeforeDocumentPrint(object d, int hDC, ref double modelToDC, ref int rect)
        {
            object[] args = { d, hDC, modelToDC, rect };
            Raise(BeforeDocumentPrint, args);
            modelToDC = (double)args[2];
            rect = (int)args[3];
        }

        /// <summary>
        /// Calls each add-in's handler on its own, as Solid Edge calls its add-ins' event sinks through COM: a sink that
        /// fails returns an error code, written here to standard error in one line, and the event goes on.
        /// </summary>
        private static void Raise(Delegate handlers, params object[] args)
        {
            if (handlers == null) return;
            foreach (Delegate handler in handlers.GetInvocationList())
            {
                try
                {
                    handler.DynamicInvoke(args);
                }
                catch (System.Reflection.TargetInvocationException e)
                {
                    Console.Error.WriteLine("Event sink {0}.{1} failed: {2}: {3}", handler.Method.DeclaringType, handler.Method.Name,
                                            e.InnerException.GetType().Name, e.InnerException.Message.Replace(Environment.NewLine, " "));
                }
            }
        }
    }

    public class Application
    {
        /// <summary>The command that saves the active document.</summary>
        private const int SaveCommandID = 57083;

        private readonly ApplicationEventSource _events = new ApplicationEventSource();
        private readonly MatTable _materials;
        private bool _useBiDM;

        public Application()
        {
            Documents = new Documents(this);
            _materials = new MatTable(this);
            SolidEdgeTCE = new SolidEdgeTCE(this);
        }

        /// <summary>The folder beside the stand-in assembly that holds the installation's data files.</summary>
        internal static string DataFolder => Path.Combine(Path.GetDirectoryName(typeof(Application).Assembly.Location), "Data");

        /// <summary>
        /// A fixed version string, whereas Solid Edge reports the version of the installed
        /// application.
        /// </summary>
        public string Version => "223.0.5.2";
        public Documents Documents { get; }
        public object ActiveDocument { get; private set; }
        public DocumentTypeConstants ActiveDocumentType => (ActiveDocument as SolidEdgeDocument)?.Type ?? DocumentTypeConstants.igUnknownDocument;
        public SelectSet ActiveSelectSet { get; } = new SelectSet();
        public object ActiveWindow => (ActiveDocument as DraftDocument)?.Window;
        public object ApplicationEvents => _events;
        internal ApplicationEventSource Events => _events;
        public int ActiveStatusBarPart { get; set; }
        public string StatusBar { get; set; } = "";
        public bool ScreenUpdating { get; set; } = true;
        public int WindowState { get; set; }
        /// <summary>
        /// Always 0 here, whereas Solid Edge returns the handle of its main window.
        /// </summary>
        public int hWnd => 0;
        public SolidEdgeTCE SolidEdgeTCE { get; }

        public void Activate() { }
        public void DoIdle() { }
        public void SetOLERequestPendingTimeout(object Value) { }
        public void SetOLEServerBusyTimeout(object Value) { }

        public void Get_Set_UseBiDM_SEOption(bool bSet, ref bool Value)
        {
            if (bSet) _useBiDM = Value;
            else Value = _useBiDM;
        }

        public MatTable GetMaterialTable() => _materials;

        public void GetGlobalParameter(ApplicationGlobalConstants Parameter, ref object Value)
        {
            // Only this one parameter is answered, with a fixed file in the Data folder. Solid
            // Edge answers many global parameters, while any other value throws here.
            switch (Parameter)
            {
                case ApplicationGlobalConstants.seApplicationGlobalPropertyDefinitions:
                    Value = Path.Combine(DataFolder, "ISOFits.txt");
                    break;
                default:
                    throw new ArgumentException("Unknown global parameter " + Parameter, nameof(Parameter));
            }
        }

        /// <summary>CommandType 1 (seTerminateAfterActivation): the command terminates right after its Activate.</summary>
        public Command CreateCommand(int CommandType) => new Command(CommandType == 1);

        /// <summary>Runs a host command between BeforeCommandRun and AfterCommandRun; 57083 saves the active document.</summary>
        public void StartCommand(int CommandID)
        {
            _events.OnBeforeCommandRun(CommandID);
            // Only the save command does anything here. Any other ID just raises BeforeCommandRun
            // and AfterCommandRun, unlike Solid Edge, which runs the command.
            if (CommandID == SaveCommandID && ActiveDocument is SolidEdgeDocument doc) doc.Save();
            _events.OnAfterCommandRun(CommandID);
        }

        internal void SetActive(SolidEdgeDocument doc)
        {
            if (ReferenceEquals(ActiveDocument, doc)) return;
            ActiveDocument = doc;
            _events.OnAfterActiveDocumentChange(doc);
        }
    }

    public class Documents : StandInList<SolidEdgeDocument>
    {
        private readonly Application _app;
        private int _newCount;
        private readonly Dictionary<string, SolidEdgeDocument> _referenced = new Dictionary<string, SolidEdgeDocument>(StringComparer.OrdinalIgnoreCase);

        internal Documents(Application app)
        {
            _app = app;
        }

        /// <summary>Opens a document file (the stand-in's XML) and makes it the active document.</summary>
        public SolidEdgeDocument Open(string Filename)
        {
            string full = Path.GetFullPath(Filename);
            SolidEdgeDocument doc = List.FirstOrDefault(d => string.Equals(d.FullName, full, StringComparison.OrdinalIgnoreCase));
            if (doc == null)
            {
                if (!_referenced.TryGetValue(full, out doc)) doc = SolidEdgeDocument.Read(_app, full);
                _referenced.Remove(full);
                List.Add(doc);
                _app.Events.OnAfterDocumentOpen(doc);
            }
            _app.SetActive(doc);
            return doc;
        }

        /// <summary>Creates a new, never saved document of a type named as in the files: Draft, Part, SheetMetal, Assembly, SyncPart, ...;
        /// it is the active document when AfterNewDocumentOpen is raised.</summary>
        public SolidEdgeDocument Add(string DocumentType)
        {
            _newCount++;
            XElement root = new XElement("Document", new XAttribute("Type", DocumentType));
            SolidEdgeDocument doc = SolidEdgeDocument.Create(_app, root);
            doc.SetFile(null, DocumentType + _newCount + doc.Extension);
            doc.Load(root);
            List.Add(doc);
            _app.SetActive(doc);
            _app.Events.OnAfterNewDocumentOpen(doc);
            return doc;
        }

        /// <summary>A document another one refers to: the open one, else read once and kept without opening it.</summary>
        internal SolidEdgeDocument Reference(string fullName)
        {
            SolidEdgeDocument doc = List.FirstOrDefault(d => string.Equals(d.FullName, fullName, StringComparison.OrdinalIgnoreCase));
            if (doc != null) return doc;
            if (!_referenced.TryGetValue(fullName, out doc)) _referenced[fullName] = doc = SolidEdgeDocument.Read(_app, fullName);
            return doc;
        }

        internal void Remove(SolidEdgeDocument doc)
        {
            List.Remove(doc);
            if (ReferenceEquals(_app.ActiveDocument, doc)) _app.SetActive(List.LastOrDefault());
        }
    }

    /// <summary>The objects selected in the active window.</summary>
    public class SelectSet
    {
        /// <summary>
        /// Nothing ever adds to this list, so Count is always 0 here. Solid Edge's select set holds
        /// whatever is selected in the window.
        /// </summary>
        private readonly List<object> _items = new List<object>();

        public int Count => _items.Count;

        public void RemoveAll() => _items.Clear();
    }

    public delegate void ISECommandEvents_ActivateEventHandler();
    public delegate void ISECommandEvents_DeactivateEventHandler();
    public delegate void ISECommandEvents_TerminateEventHandler();
    public delegate void ISECommandEvents_IdleEventHandler(int lCount, ref bool pbMore);
    public delegate void ISECommandEvents_KeyPressEventHandler(ref short KeyAscii);
    public delegate void ISEMouseEvents_MouseClickEventHandler(short sButton, short sShift, double dX, double dY, double dZ,
                                                               object pWindowDispatch, int lKeyPointType, object pGraphicDispatch);

    /// <summary>A tool's command: Start raises Activate, setting Done raises Terminate.</summary>
    public class Command
    {
        private readonly bool _terminateAfterActivation;
        private bool _done;
        private bool _running;

        internal Command(bool terminateAfterActivation)
        {
            _terminateAfterActivation = terminateAfterActivation;
        }

        public Mouse Mouse { get; } = new Mouse();

#pragma warning disable CS0067 // raised by the host's window, which the stand-in does not have
        public event ISECommandEvents_ActivateEventHandler Activate;
        public event ISECommandEvents_DeactivateEventHandler Deactivate;
        public event ISECommandEvents_TerminateEventHandler Terminate;
        public event ISECommandEvents_IdleEventHandler Idle;
        public event ISECommandEvents_KeyPressEventHandler KeyPress;
#pragma warning restore CS0067

        public void Start()
        {
            _running = true;
            Activate?.Invoke();
            if (_terminateAfterActivation) Done = true;
        }

        public bool Done
        {
            get => _done;
            set
            {
                _done = value;
                if (!value || !_running) return;
                _running = false;
                Terminate?.Invoke();
            }
        }
    }

    public class Mouse
    {
#pragma warning disable CS0067 // raised by the host's window, which the stand-in does not have
        public event ISEMouseEvents_MouseClickEventHandler MouseClick;
#pragma warning restore CS0067
    }

    public interface ISEAddIn { }
    public interface ISEAddInEx : ISEAddIn { }
    public interface ISEAddInEx2 : ISEAddInEx { }
    public interface ISolidEdgeBar { }
    public interface ISolidEdgeBarEx : ISolidEdgeBar { }
    public interface ISolidEdgeBarEx2 : ISolidEdgeBarEx { }

    /// <summary>The host's record of a loaded add-in.</summary>
    public class AddIn
    {
        public AddIn(Application application)
        {
            Application = application;
        }

        public object Application { get; }
    }

    /// <summary>
    /// Teamcenter queries. The session is in Teamcenter mode while a document from Teamcenter is open (its file names the
    /// Teamcenter version: &lt;Document Teamcenter="13.3"&gt;); that document's folder is the cache.
    /// </summary>
    public class SolidEdgeTCE
    {
        private readonly Application _app;

        internal SolidEdgeTCE(Application app)
        {
            _app = app;
        }

        private SolidEdgeDocument Managed => _app.Documents.List.FirstOrDefault(d => d.TeamcenterVersion != null);

        public void GetTeamCenterMode(ref bool IsTCMode) => IsTCMode = Managed != null;

        public void GetTeamcenterVersion(ref string Version, ref string Revision)
        {
            Version = Managed?.TeamcenterVersion ?? "";
            // The revision is always empty here, even when a Teamcenter document is open.
            Revision = "";
        }

        public void GetPDMCachePath(ref string Path) => Path = Managed?.Path ?? "";

        public void GetDocumentUID(string FilePath, ref string ItemID, ref string RevID)
        {
            // This always throws, even while Managed finds a Teamcenter document. In Teamcenter
            // mode Solid Edge returns the item and revision IDs instead.
            throw new InvalidOperationException("Not in Teamcenter mode: " + FilePath + " has no item.");
        }

        public void GetDatasetNameFromCookie(string FilePath, ref string DatasetName)
        {
            // This always throws as well, even in Teamcenter mode, where Solid Edge gives the
            // dataset name.
            throw new InvalidOperationException("Not in Teamcenter mode: " + FilePath + " has no dataset.");
        }
    }

    /// <summary>
    /// The material table: material libraries are the *.mtl files (XML, &lt;Material Name Density [Favorite]&gt;)
    /// in the Data folder. Applying a material sets the document's material name and density.
    /// </summary>
    public class MatTable
    {
        private readonly Application _app;
        private readonly List<string> _recent = new List<string>();

        internal MatTable(Application app)
        {
            _app = app;
        }

        private static string[] Libraries => Directory.Exists(Application.DataFolder)
            ? Directory.GetFiles(Application.DataFolder, "*.mtl").OrderBy(f => f).ToArray() : new string[0];

        private static IEnumerable<XElement> Materials(string library) => XDocument.Load(library).Root.Elements("Material");

        private static IEnumerable<XElement> AllMaterials => Libraries.SelectMany(Materials);

        public void GetMaterialLibraryFileList(ref object FileList, ref int Count)
        {
            string[] files = Libraries;
            FileList = files;
            Count = files.Length;
        }

        public void GetMaterialListFromLibrary(string LibraryName, ref int Count, ref object Materials)
        {
            string lib = Libraries.FirstOrDefault(f => string.Equals(Path.GetFileNameWithoutExtension(f), LibraryName, StringComparison.OrdinalIgnoreCase)
                                                        || string.Equals(f, LibraryName, StringComparison.OrdinalIgnoreCase));
            if (lib == null) throw new FileNotFoundException("Material library not found: " + LibraryName);
            string[] names = MatTable.Materials(lib).Select(m => Xml.Str(m, "Name")).ToArray();
            Materials = names;
            Count = names.Length;
        }

        public void GetMRUMaterialList(ref object Names, ref object Objects, ref int Count)
        {
            Names = _recent.ToArray();
            Objects = new object[_recent.Count];
            Count = _recent.Count;
        }

        public void GetFavoriteMaterialList(ref object Names, ref object Objects, ref int Count)
        {
            string[] names = AllMaterials.Where(m => Xml.Bool(m, "Favorite")).Select(m => Xml.Str(m, "Name")).ToArray();
            Names = names;
            Objects = new object[names.Length];
            Count = names.Length;
        }

        public void GetCurrentMaterialName(object Document, ref string MaterialName)
        {
            MaterialName = Design(Document).Material;
        }

        public void ApplyMaterial(object Document, string MaterialName)
        {
            SolidEdgePart_VALRETIA.DesignDocument doc = Design(Document);
            XElement m = AllMaterials.FirstOrDefault(x => string.Equals(Xml.Str(x, "Name"), MaterialName, StringComparison.OrdinalIgnoreCase));
            if (m == null) throw new ArgumentException("Material not in any library: " + MaterialName, nameof(MaterialName));
            doc.SetMaterial(Xml.Str(m, "Name"), Xml.Dbl(m, "Density"));
            _recent.Remove(doc.Material);
            _recent.Insert(0, doc.Material);
        }

        private static SolidEdgePart_VALRETIA.DesignDocument Design(object document)
        {
            return document as SolidEdgePart_VALRETIA.DesignDocument
                   ?? throw new ArgumentException("Materials apply to part and sheet-metal documents only.", nameof(document));
        }
    }
}
