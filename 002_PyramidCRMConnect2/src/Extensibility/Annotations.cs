/*
 * Declares local COM interop types that stand in for the Office add-in, ribbon and Outlook ones:
 * the add-in connection interface, the ribbon callback interfaces, a small subset of Outlook's
 * collections, items and enums, and the Application and Items event interfaces. TypeIdentifier
 * marks them for type equivalence, so the runtime treats each one as the matching type from the
 * host's type library. Interfaces marked as IDispatch are called through their DispIds. The others
 * are called through vtable slots in the order they are declared.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace Extensibility
{
  /// <summary>
  /// With no InterfaceType this defaults to a dual interface, so the host can call these five
  /// members through vtable slots in declaration order; reordering them would break those calls
  /// even though each has a DispId.
  /// </summary>
  [ComImport, TypeIdentifier]
  [GuidAttribute("B65AD801-ABAF-11D0-BB8B-00A0C90F2744")]
  public interface IDTExtensibility2
  {
    /// <summary>
    /// Application and AddInInst arrive as IDispatch objects and custom is a SAFEARRAY passed by
    /// reference, so the types here must match the host's signature exactly.
    /// </summary>
    [DispId(1)]
    void OnConnection(
      [In, MarshalAs(UnmanagedType.IDispatch)] object Application, 
      [In] ext_ConnectMode ConnectMode, 
      [In, MarshalAs(UnmanagedType.IDispatch)] object AddInInst, 
      [In] ref Array custom);

    [DispId(2)]
    void OnDisconnection([In] ext_DisconnectMode RemoveMode, [In] ref Array custom);

    [DispId(3)]
    void OnAddInsUpdate([In] ref Array custom);

    [DispId(4)]
    void OnStartupComplete([In] ref Array custom);

    [DispId(5)]
    void OnBeginShutdown([In] ref Array custom);
  }

  /// <summary>
  /// Each enum's numeric values must equal those in the host's type library; the TypeIdentifier
  /// scope and name are what let it unify with the host's enum.
  /// </summary>
  [GuidAttribute("289E9AF1-4973-11D1-AE81-00A0C90F26F4")]
  [TypeIdentifier("ac0714f2-3d04-11d1-ae7d-00a0c90f26f4", "Extensibility.ext_ConnectMode")]
  public enum ext_ConnectMode
  {
    ext_cm_AfterStartup = 0,
    ext_cm_Startup = 1,
    ext_cm_External = 2,
    ext_cm_CommandLine = 3,
    ext_cm_Solution = 4,
    ext_cm_UISetup = 5
  }

  [GuidAttribute("289E9AF2-4973-11D1-AE81-00A0C90F26F4")]
  [TypeIdentifier("ac0714f2-3d04-11d1-ae7d-00a0c90f26f4", "Extensibility.ext_DisconnectMode")]
  public enum ext_DisconnectMode
  {
    ext_dm_HostShutdown = 0,
    ext_dm_UserClosed = 1,
    ext_dm_UISetupComplete = 2,
    ext_dm_SolutionClosed = 3
  }
}

namespace Microsoft.Office.Core
{
  /// <summary>
  /// Passed to every ribbon callback; Id says which control fired, and Context is late-bound, so
  /// members used on it are resolved at run time.
  /// </summary>
  [ComImport, TypeIdentifier]
  [GuidAttribute("000C0395-0000-0000-C000-000000000046")]
  public interface IRibbonControl
  {
    string Id { [DispId(1)] [return: MarshalAs(UnmanagedType.BStr)] get; }
    dynamic Context { [DispId(2)] [return: MarshalAs(UnmanagedType.IDispatch)] get; }
  }
}

namespace Microsoft.Office.Core
{
  /// <summary>
  /// The host calls GetCustomUI once per ribbon type with its RibbonID and expects ribbon XML
  /// markup back, or an empty string for none.
  /// </summary>
  [ComImport, TypeIdentifier]
  [GuidAttribute("000C0396-0000-0000-C000-000000000046")]
  public interface IRibbonExtensibility
  {
    [DispId(1)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string GetCustomUI([In, MarshalAs(UnmanagedType.BStr)] string RibbonID);
  }

  /// <summary>
  /// Invalidate makes the host re-query the callbacks of every custom control, while
  /// InvalidateControl does so only for the control whose id is given.
  /// </summary>
  [ComImport, TypeIdentifier]
  [GuidAttribute("000C03A7-0000-0000-C000-000000000046")]
  public interface IRibbonUI
  {
    [DispId(1)]
    void Invalidate();
    [DispId(2)]
    void InvalidateControl([In, MarshalAs(UnmanagedType.BStr)] string ControlID);
  }
}

namespace Microsoft.Office.Interop.Outlook
{
  /// <summary>
  /// These delegate signatures must match the event methods of the source interfaces further down.
  /// </summary>
  [TypeIdentifier("00062fff-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Outlook.ApplicationEvents_QuitEventHandler")]
  public delegate void ApplicationEvents_QuitEventHandler();

  [TypeIdentifier("00062fff-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Outlook.ItemsEvents_ItemAddEventHandler")]
  public delegate void ItemsEvents_ItemAddEventHandler([In, MarshalAs(UnmanagedType.IDispatch)] object Item);
}

namespace Microsoft.Office.Interop.Outlook
{
  [ComImport, TypeIdentifier]
  [Guid("000630E4-0000-0000-C000-000000000046")]
  public interface _Categories : IEnumerable
  {
    /// <summary>
    /// Index is marshalled as a VARIANT, so whatever value the host collection accepts as a key can
    /// be passed through one parameter.
    /// </summary>
    Category this[[In, MarshalAs(UnmanagedType.Struct)] object Index] { [DispId(0)] [return: MarshalAs(UnmanagedType.Interface)] get; }
    /// <summary>
    /// Color and ShortcutKey are Optional, so callers may leave them out and they are sent as
    /// missing arguments.
    /// </summary>
    [DispId(0x5f)]
    [return: MarshalAs(UnmanagedType.Interface)]
    Category Add([In, MarshalAs(UnmanagedType.BStr)] string Name, [In, Optional, MarshalAs(UnmanagedType.Struct)] object Color, [In, Optional, MarshalAs(UnmanagedType.Struct)] object ShortcutKey);
  }
}

namespace Microsoft.Office.Interop.Outlook
{
  /// <summary>
  /// Shares the GUID of _Categories and adds nothing, so it can be used wherever the collection
  /// itself is expected.
  /// </summary>
  [ComImport, TypeIdentifier]
  [Guid("000630E4-0000-0000-C000-000000000046")]
  public interface Categories : _Categories
  {
  }

  [ComImport, TypeIdentifier]
  [Guid("000630E5-0000-0000-C000-000000000046")]
  public interface Category
  {
  }

  [TypeIdentifier("00062fff-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Outlook.OlCategoryColor")]
  public enum OlCategoryColor
  {
    olCategoryColorDarkBlue = 23
  }

  [TypeIdentifier("00062fff-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Outlook.OlMailRecipientType")]
  public enum OlMailRecipientType
  {
    olCC = 2,
    olBCC = 3
  }

  /// <summary>
  /// Only some members are declared, so calls go through IDispatch by DispId.
  /// </summary>
  [ComImport, TypeIdentifier]
  [Guid("00063034-0000-0000-C000-000000000046")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface MailItem
  {
    string Subject { [DispId(0x37)] [return: MarshalAs(UnmanagedType.BStr)] get; }
    /// <summary>
    /// Categories is read and written as one BSTR through the same DispId.
    /// </summary>
    string Categories { [DispId(0x9001)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(0x9001)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
    [DispId(0xf048)]
    void Save();
    [DispId(0xf04a)]
    void Delete();
  }

  /// <summary>
  /// The application's events are hooked through ApplicationEvents_Event; its members are used
  /// late-bound.
  /// </summary>
  [ComImport, TypeIdentifier]
  [Guid("00063001-0000-0000-C000-000000000046")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface Application : ApplicationEvents_Event
  {
  }

  /// <summary>
  /// Sink dispinterface: the host raises Quit by invoking DispId 0xf007 on it.
  /// </summary>
  [ComImport, TypeIdentifier]
  [Guid("0006304E-0000-0000-C000-000000000046")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface ApplicationEvents
  {
    [DispId(0xf007)]
    void Quit();
  }

  /// <summary>
  /// Attaching a handler to Quit through this interface has the runtime connect a sink to the
  /// host's connection point for ApplicationEvents; removing the last handler disconnects it.
  /// </summary>
  [ComEventInterface(typeof(ApplicationEvents), typeof(ApplicationEvents))]
  [TypeIdentifier("00062fff-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Outlook.ApplicationEvents_Event")]
  public interface ApplicationEvents_Event
  {
    event ApplicationEvents_QuitEventHandler Quit;
  }

  [ComImport, TypeIdentifier]
  [Guid("00063041-0000-0000-C000-000000000046")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface Items : ItemsEvents_Event
  {
  }

  [ComImport, TypeIdentifier]
  [Guid("00063077-0000-0000-C000-000000000046")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface ItemsEvents
  {
    [DispId(0xf001)]
    void ItemAdd([In, MarshalAs(UnmanagedType.IDispatch)] object Item);
  }

  /// <summary>
  /// Same event plumbing for collections: ItemAdd is raised with the newly added item as an
  /// IDispatch object.
  /// </summary>
  [ComEventInterface(typeof(ItemsEvents), typeof(ItemsEvents))]
  [TypeIdentifier("00062fff-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Outlook.ItemsEvents_Event")]
  public interface ItemsEvents_Event
  {
    event ItemsEvents_ItemAddEventHandler ItemAdd;
  }
}

namespace Microsoft.Office.Core
{
  [TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.MsoAppLanguageID")]
  public enum MsoAppLanguageID
  {
    msoLanguageIDInstall = 1
  }
}

namespace PyramidCRMConnect2
{
  /// <summary>
  /// The window handle of an Office window (explorer, inspector, document).
  /// </summary>
  [ComImport]
  [Guid("00000114-0000-0000-C000-000000000046")]
  [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
  public interface IOleWindow
  {
    /// <summary>
    /// The IUnknown layout puts GetWindow in the first slot after IUnknown; it returns the native
    /// window handle, and a failing HRESULT is thrown as an exception.
    /// </summary>
    IntPtr GetWindow();
  }
}
