using Microsoft.CSharp.RuntimeBinder;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Controls;

namespace PyramidCRMConnect2
{
    /// <summary>
    /// This class represents a Task Dialog
    /// </summary>
    class TaskDialog
    {
        /// <summary>
        /// Internal class, containing the Native code.
        /// </summary>
        static class TaskDialogNativeMethods
        {
            #region TASKDIALOG Enums
            /// <summary>
            /// Ideal width of the task dialog
            /// </summary>
            internal const int TASKDIALOG_IDEALWIDTH = 0;
            /// <summary>
            /// Index of task dialog shield button 
            /// </summary>
            internal const int TASKDIALOG_BUTTON_SHIELD_ICON = 1;
            /// <summary>
            /// The start of the general purpose message range
            /// </summary>
            internal const int WM_USER = 0x400;
            /// <summary>
            /// The value indicating that no radio button is selected by default.
            /// </summary>
            /// <remarks>
            /// This constant can be passed as nDefaultRadioButton when the dialog box is created.
            /// </remarks>
            internal const int NO_DEFAULT_BUTTON_SPECIFIED = 0;

            // Enums

            internal enum TD_ICON
            {
                /// <summary>
                /// A warning icon.
                /// </summary>
                TD_WARNING_ICON = unchecked((int)0xFFFF),

                /// <summary>
                /// An error icon
                /// </summary>
                TD_ERROR_ICON = unchecked((int)0xFFFE),

                /// <summary>
                /// An information icon
                /// </summary>
                TD_INFORMATION_ICON = unchecked((int)0xFFFD),

                /// <summary>
                /// A shield icon
                /// </summary>
                TD_SHIELD_ICON = unchecked((int)0xFFFC)
            }

            /// <summary>
            /// Task Dialog element id
            /// </summary>
            internal enum TASKDIALOG_ELEMENTS
            {
                /// <summary>
                /// The content text
                /// </summary>
                TDE_CONTENT,

                /// <summary>
                /// The expanded information text
                /// </summary>
                TDE_EXPANDED_INFORMATION,

                /// <summary>
                /// Footer
                /// </summary>
                TDE_FOOTER,

                /// <summary>
                /// Main instruction
                /// </summary>
                TDE_MAIN_INSTRUCTION
            }

            /// <summary>
            /// Indicates the custom icon element that is being updated
            /// </summary>
            internal enum TASKDIALOG_ICON_ELEMENT
            {
                /// <summary>
                /// main icon
                /// </summary>
                TDIE_ICON_MAIN,

                /// <summary>
                /// footer icon
                /// </summary>
                TDIE_ICON_FOOTER
            }

            /// <summary>
            /// Task Dialog flags
            /// </summary>
            [Flags]
            internal enum TASKDIALOG_FLAGS
            {
                /// <summary>
                /// No task dialog flags are set 
                /// </summary>
                NONE = 0x0000,

                /// <summary>
                /// Enable hyperlink support for the strings specified in the pszContent and pszExpandedInformation and pszFooter members of the structure. 
                /// When TDF_ENABLE_HYPERLINKS is not specified, hyperlink-like strings are displayed as text with no processing.
                /// </summary>
                TDF_ENABLE_HYPERLINKS = 0x0001,

                /// <summary>
                /// Use the icon handle specified in the main icon union as the main icon. 
                /// </summary>
                TDF_USE_HICON_MAIN = 0x0002,

                /// <summary>
                /// Use the icon handle specified in the footer icon union as the footer icon. 
                /// </summary>
                TDF_USE_HICON_FOOTER = 0x0004,

                /// <summary>
                /// Allow the dialog to be closed using the ALT-F4 key and the Close command on the System menu. 
                /// If you use this flag, you must also provide TDCBF_CANCEL_BUTTON as a regular button, a common button, or through the cButtons and pButtons members.
                /// </summary>
                TDF_ALLOW_DIALOG_CANCELLATION = 0x0008,

                /// <summary>
                /// Use command links instead of buttons for regular buttons.
                /// When this value is specified, common buttons are not converted. 
                /// </summary>
                TDF_USE_COMMAND_LINKS = 0x0010,

                /// <summary>
                /// Use command links for buttons, and do not display an icon on the button. This value implies TDF_USE_COMMAND_LINKS.
                /// </summary>
                TDF_USE_COMMAND_LINKS_NO_ICON = 0x0020,

                /// <summary>
                /// Display the expanded information at the bottom of the dialog's footer area instead of immediately after the content.
                /// </summary>
                TDF_EXPAND_FOOTER_AREA = 0x0040,

                /// <summary>
                /// Expand the information displayed in the expanded information area when the dialog is first displayed. 
                /// The user can hide the information using the expando button.
                /// </summary>
                TDF_EXPANDED_BY_DEFAULT = 0x0080,

                /// <summary>
                /// The verification checkbox is checked when the dialog is first displayed.
                /// </summary>
                /// <remarks>
                /// The checkbox state can be retrieved using the output parameter from the call to Show that creates the dialog.
                /// </remarks>
                TDF_VERIFICATION_FLAG_CHECKED = 0x0100,

                /// <summary>
                /// Display the dialog's progress bar.
                /// Applications must send messages to the dialog to modify the state of the progress bar (position and state values) 
                /// after it is displayed; that is, after TDN_CREATED is issued by the dialog.
                /// </summary>
                TDF_SHOW_PROGRESS_BAR = 0x0200,

                /// <summary>
                /// Display a marquee progress bar. 
                /// Its state can be controlled with the TDM_SET_MARQUEE_PROGRESS_BAR and TDM_SET_PROGRESS_BAR_STATE messages.
                /// Applications must send messages to the dialog to modify the state of the progress bar (position and state values) 
                /// after it is displayed; that is, after TDN_CREATED is issued by the dialog.
                /// </summary>
                TDF_SHOW_MARQUEE_PROGRESS_BAR = 0x0400,

                /// <summary>
                /// Cause the dialog to issue an additional notification, TDN_TIMER, approximately every 200 milliseconds.
                /// </summary>
                TDF_CALLBACK_TIMER = 0x0800,

                /// <summary>
                /// Have the dialog center itself in the window associated with hWndParent (even if the handle is not the currently active window). 
                /// If this flag is not set or if the dialog has no parent, the dialog will center itself on the monitor with the current focus.
                /// </summary>
                TDF_POSITION_RELATIVE_TO_WINDOW = 0x1000,

                /// <summary>
                /// Cause any text to be displayed with right-to-left (RTL) reading order.
                /// </summary>
                /// <remarks>
                /// If the system language is Hebrew or Arabic, the reading order defaults to RTL.
                /// For more information, see Right-to-Left Reading Order
                /// </remarks>
                TDF_RTL_LAYOUT = 0x2000,

                /// <summary>
                /// Specifying that no radio button is selected by default.
                /// </summary>
                TDF_NO_DEFAULT_RADIO_BUTTON = 0x4000,
            }

            /// <summary>
            ///Task Dialog notifications
            /// </summary>
            internal enum TASKDIALOG_NOTIFICATIONS
            {
                /// <summary>
                /// Indicates that the task dialog has been created. 
                /// It is at this time that the application should send task dialog messages to set focus or other updates to the dialog.
                /// </summary>
                TDN_CREATED = 0,

                /// <summary>
                /// The taskdialog is navigated to a new page.
                /// </summary>
                TDN_NAVIGATED = 1,

                /// <summary>
                /// Indicates that the user has clicked a button.
                /// wParam is the button id.
                /// Return S_FALSE from the callback to keep the dialog open.
                /// </summary>
                TDN_BUTTON_CLICKED = 2,

                /// <summary>
                /// Indicates that the user clicked on a hyperlink.
                /// The lParam member is the address of a null-terminated string that contains the href for the hyperlink. 
                /// </summary>                
                TDN_HYPERLINK_CLICKED = 3,

                /// <summary>
                /// Sent approximately every 200 milliseconds when TDF_CALLBACK_TIMER is set.
                /// wParam holds the milliseconds elapsed since the dialog was created or the timer was reset.             
                /// </summary>
                TDN_TIMER = 4,

                /// <summary>
                /// Indicates that the the task dialog is about to be destroyed.
                /// </summary>
                TDN_DESTROYED = 5,

                /// <summary>
                /// Indicates that a radio button was clicked. 
                /// wParam is the button ID.
                /// </summary>                
                TDN_RADIO_BUTTON_CLICKED = 6,

                /// <summary>
                /// Indicates that the task dialog has been constructed, before it is displayed.
                /// </summary>                
                TDN_DIALOG_CONSTRUCTED = 7,

                /// <summary>
                /// Verification checkbox clicked 
                /// </summary>                
                TDN_VERIFICATION_CLICKED = 8,

                /// <summary>
                /// The user pressed F1.
                /// </summary>                
                TDN_HELP = 9,

                /// <summary>
                /// Notifies the callback that the expando button has been clicked. 
                /// wParam contains the expando's current state so its 0 is not expanded.
                /// </summary>                
                TDN_EXPANDO_BUTTON_CLICKED = 10,

            }

            /// <summary>
            /// Task Dialog messages
            /// </summary>
            internal enum TASKDIALOG_MESSAGES
            {
                /// <summary>
                /// These numbers must equal the native message IDs, because the dialog recognises
                /// messages only by their value.
                /// </summary>
                TDM_NAVIGATE_PAGE = WM_USER + 101, //Navigates the dialog to a new dialog box.
                TDM_CLICK_BUTTON = WM_USER + 102, //simulate clicking a button
                TDM_SET_MARQUEE_PROGRESS_BAR = WM_USER + 103, //Set marquee on/off
                TDM_SET_PROGRESS_BAR_STATE = WM_USER + 104, //Set state to normal(green) error (red) and paused (yellow) Only takes effect if dialog has progress bar control
                TDM_SET_PROGRESS_BAR_RANGE = WM_USER + 105, //set range of progress bar control
                TDM_SET_PROGRESS_BAR_POS = WM_USER + 106, //set position for progress bar control
                TDM_SET_PROGRESS_BAR_MARQUEE = WM_USER + 107, //Set marquee for progress bar control
                TDM_SET_ELEMENT_TEXT = WM_USER + 108,
                TDM_CLICK_RADIO_BUTTON = WM_USER + 110,
                TDM_ENABLE_BUTTON = WM_USER + 111,
                TDM_ENABLE_RADIO_BUTTON = WM_USER + 112,
                TDM_CLICK_VERIFICATION = WM_USER + 113,
                TDM_UPDATE_ELEMENT_TEXT = WM_USER + 114, //sets new content after the dialog has been created
                TDM_SET_BUTTON_ELEVATION_REQUIRED_STATE = WM_USER + 115, //adds a shield to a task dialog button
                TDM_UPDATE_ICON = WM_USER + 116, //updates main or footer icon  
            }

            // Delegates

            /// <summary>
            /// Points to an application-defined callback function that receives notifications.
            /// </summary>
            internal delegate int PFTASKDIALOGCALLBACK(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam, IntPtr lpRefData);

            /// <summary>
            /// Delegate matching the signature of TaskDialogIndirect.
            /// </summary>
            internal delegate int TDIDelegate(
                [In]
                TASKDIALOGCONFIG pTaskConfig,
                out int pnButton,
                out int pnRadioButton,
                out bool pVerificationFlagChecked
            );

            // PINVOKES
            [DllImport("comctl32.dll", CharSet = CharSet.Auto, SetLastError = true, PreserveSig = false)]
            internal static extern void TaskDialogIndirect(
            [In] TASKDIALOGCONFIG pTaskConfig,
            out int pnButton,
            out int pnRadioButton,
            out bool pVerificationFlagChecked
            );

            /// <summary>
            /// Combine flag values in any logical combination to create a TASKDIALOG_CONFIG structure
            /// specifying the title, main content, footer, buttons, and icons for the dialog, 
            /// as well as the state of the dialog, radio buttons, and/or verification checkbox.
            /// </summary>
            [StructLayout(LayoutKind.Sequential, Pack = 4, CharSet = CharSet.Auto)]
            internal class TASKDIALOGCONFIG
            {
                /// <summary>
                /// Represents the size of the structure.
                /// </summary>
                internal uint cbSize;
                /// <summary>
                /// Represents the parent window handle for the dialog.
                /// </summary>
                internal IntPtr hwndParent;
                /// <summary>
                /// An instance handle to the module that contains the icon and string resources
                /// used for custom icon display (that is, if there are flags set for custom icons). 
                /// If custom icons are not used, this member can be set to NULL. 
                /// </summary>
                internal IntPtr hInstance;
                /// <summary>
                /// Represents the TaskDialogFlags.
                /// </summary>
                internal TASKDIALOG_FLAGS dwFlags;
                /// <summary>
                /// The buttons that should be displayed in the Task Dialog. To create custom buttons, use the pButtons member.
                /// </summary>
                internal TASKDIALOG_COMMON_BUTTON_FLAGS dwCommonButtons;
                /// <summary>
                /// The Task Dialog window title. 
                /// To specify that the calling executable name should be used for the title, set pszWindowTitle to NULL.
                /// </summary>
                [MarshalAs(UnmanagedType.LPWStr)]
                internal string pszWindowTitle;
                /// <summary>
                /// An icon to be displayed as part of the Task Dialog.
                /// </summary>
                internal TASKDIALOGCONFIG_ICON_UNION MainIcon;
                /// <summary>
                /// The main instruction text.
                /// </summary>
                [MarshalAs(UnmanagedType.LPWStr)]
                internal string pszMainInstruction;
                /// <summary>
                /// From here on, fields must stay in exactly the native TASKDIALOGCONFIG order,
                /// because the layout is sequential.
                /// </summary>
                [MarshalAs(UnmanagedType.LPWStr)]
                internal string pszContent;
                /// <summary>
                /// cButtons stays 0 and dwCommonButtons is never set by this class. The dialog then
                /// falls back to showing a single OK button.
                /// </summary>
                internal uint cButtons;
                internal IntPtr pButtons;
                /// <summary>
                /// With nDefaultButton at 0, the dialog picks its first button as the default.
                /// </summary>
                internal int nDefaultButton;
                internal uint cRadioButtons;
                internal IntPtr pRadioButtons;
                /// <summary>
                /// Zero equals NO_DEFAULT_BUTTON_SPECIFIED, and it is only meaningful when radio
                /// buttons are supplied.
                /// </summary>
                internal int nDefaultRadioButton;
                /// <summary>
                /// The verification text.
                /// </summary>
                [MarshalAs(UnmanagedType.LPWStr)]
                internal string pszVerificationText;
                /// <summary>
                /// The info for the expando button
                /// </summary>
                [MarshalAs(UnmanagedType.LPWStr)]
                internal string pszExpandedInformation;
                /// <summary>
                /// the text of the expanded expandobutton
                /// </summary>
                [MarshalAs(UnmanagedType.LPWStr)]
                internal string pszExpandedControlText;
                /// <summary>
                /// the text of the collapsed expandobutton
                /// </summary>
                [MarshalAs(UnmanagedType.LPWStr)]
                internal string pszCollapsedControlText;
                /// <summary>
                /// An icon to be displayed as part of the footer. 
                /// To indicate this icon, use the TDF_USE_HICON_FOOTER flag.
                /// </summary>
                internal TASKDIALOGCONFIG_ICON_UNION FooterIcon;
                /// <summary>
                /// The footer text
                /// </summary>
                [MarshalAs(UnmanagedType.LPWStr)]
                internal string pszFooter;
                /// <summary>
                /// A PFTASKDIALOGCALLBACK delegate pointing to a managed method called from native code to 
                /// enable the user to handle the notificatons as the Task Dialog interacts with the user. 
                /// The notifications are defined by the TASKDIALOG_NOTIFICATIONS enum.
                /// </summary>
                internal PFTASKDIALOGCALLBACK pfCallback;
                /// <summary>
                /// An application-defined value that the Task Dialog passes to the pfnCallback function specified by this structure.
                /// </summary>
                internal IntPtr lpCallbackData;
                /// <summary>
                /// The width of the Task Dialog's client area in DLU's. If 0, Task Dialog will calculate the ideal width.
                /// </summary>
                internal uint cxWidth;
            }

            /// <summary>
            /// Used to describe the icon to be displayed in the task dialog.
            /// </summary>
            [StructLayout(LayoutKind.Explicit, CharSet = CharSet.Auto)]
            internal struct TASKDIALOGCONFIG_ICON_UNION
            {

                /// <summary>
                /// All three fields overlap at offset 0. Whichever field is written last determines
                /// what native code reads.
                /// </summary>
                [FieldOffset(0)]
                internal int hMainIcon;

                [FieldOffset(0)]
                internal int pszIcon;

                /// <summary>
                /// The IntPtr member makes the union pointer-sized, so it is 4 bytes in a 32-bit
                /// process and 8 in a 64-bit one. This keeps the following TASKDIALOGCONFIG fields
                /// at the offsets native code expects.
                /// </summary>
                [FieldOffset(0)]
                internal IntPtr spacer; //used to make sure this is the right size for marshaling

                /// <summary>
                /// Constructor to create new structure with a standard icon.
                /// </summary>
                /// <param name="i">Task dialog's standard icon</param>
                internal TASKDIALOGCONFIG_ICON_UNION(int i)
                {
                    // A struct constructor must assign every field. The order matters because the
                    // fields overlap: spacer zeroes all bytes first, including the upper half on
                    // 64-bit, and hMainIcon written last leaves i in the low 4 bytes.
                    spacer = IntPtr.Zero;
                    pszIcon = 0;
                    hMainIcon = i;
                }
            }

            /// <summary>
            /// Represents the Task Dialog buttons that can be used in a Windows Vista task dialog. 
            /// To use these values, combine them at a time into the dwCommonButtons member of TASKDIALOGCONFIG.
            /// </summary>
            [Flags]
            internal enum TASKDIALOG_COMMON_BUTTON_FLAGS
            {
                /// <summary>
                /// The OK button.
                /// </summary>
                TDCBF_OK_BUTTON = 0x0001,

                /// <summary>
                /// The Yes button.
                /// </summary>
                TDCBF_YES_BUTTON = 0x0002,

                /// <summary>
                /// The No button.
                /// </summary>
                TDCBF_NO_BUTTON = 0x0004,

                /// <summary>
                /// The Cancel button.
                /// </summary>
                TDCBF_CANCEL_BUTTON = 0x0008,

                /// <summary>
                /// The Retry button.
                /// </summary>
                TDCBF_RETRY_BUTTON = 0x0010,

                /// <summary>
                /// The Close button.
                /// </summary>
                TDCBF_CLOSE_BUTTON = 0x0020
            }

            /// <summary>
            /// Represents the button ID return values from the Task Dialog. These values are output from the dialog and not input values.
            /// </summary>
            internal enum TASKDIALOG_COMMON_BUTTON_RETURN_ID
            {
                /// <summary>
                /// These are the standard dialog command IDs that come back in pnButton, so their
                /// values must not change.
                /// </summary>
                IDOK = 1,
                IDCANCEL = 2,
                IDABORT = 3,
                IDRETRY = 4,
                IDIGNORE = 5,
                IDYES = 6,
                IDNO = 7,
                IDCLOSE = 8
            }

            /// <summary>
            /// Represents the state of the progress bar used in this Task Dialog.
            /// </summary>
            internal enum PBST : int
            {
                /// <summary>
                /// Normal (green)
                /// </summary>
                PBST_NORMAL = 0x0001,

                /// <summary>
                /// Error (red)
                /// </summary>
                PBST_ERROR = 0x0002,

                /// <summary>
                /// Paused (yellow)
                /// </summary>
                PBST_PAUSED = 0x0003
            }

            /// <summary>
            /// Represents a task dialog button.
            /// </summary>
            [StructLayout(LayoutKind.Sequential, Pack = 4, CharSet = CharSet.Auto)]
            internal struct TASKDIALOG_BUTTON
            {
                /// <summary>
                /// The button id.
                /// </summary>
                internal int nButtonID;
                /// <summary>
                /// The button text.
                /// </summary>
                [MarshalAs(UnmanagedType.LPWStr)]
                internal string pszButtonText;

                /// <summary>
                /// Constructor to create a new task dialog button
                /// </summary>
                /// <param name="n">id of the button</param>
                /// <param name="txt">text of the button</param>
                public TASKDIALOG_BUTTON(int n, string txt)
                {
                    nButtonID = n;
                    pszButtonText = txt;
                }
            }

        }
        #endregion

        // Fields
        public string MainInstruction = "";
        /// <summary>
        /// These defaults are copied straight into the native structure by Show(). Empty strings
        /// are passed as empty text, not as null.
        /// </summary>
        public ICON MainIcon = ICON.NONE;
        public string Content = "";
        public string ExpandedInformation = "";
        public string Footer = "";
        public string WindowTitle = "";
        public string VerificationText = "";

        public enum ICON : int
        {
            NONE = 0x0000,
            /// <summary>
            /// Each ICON value is cast from TD_ICON, so Show() can put it into the icon union
            /// without any translation.
            /// </summary>
            WARNING = (int)TaskDialogNativeMethods.TD_ICON.TD_WARNING_ICON,
            ERROR = (int)TaskDialogNativeMethods.TD_ICON.TD_ERROR_ICON,
            INFORMATION = (int)TaskDialogNativeMethods.TD_ICON.TD_INFORMATION_ICON,
            SHIELD = (int)TaskDialogNativeMethods.TD_ICON.TD_SHIELD_ICON

        }

        /// <summary>
        /// This is the overload Show() calls. PreserveSig = false turns a failed HRESULT into a
        /// thrown exception instead of a return value.
        /// </summary>
        [DllImport("comctl32.dll", EntryPoint = "TaskDialogIndirect", CharSet = CharSet.Auto, SetLastError = true, PreserveSig = false)]
        static extern void TaskDialogIndirect(TaskDialogNativeMethods.TASKDIALOGCONFIG pTaskConfig, out int pnButton, out int pnRadioButton, out bool pVerificationFlagChecked);
        [DllImport("comctl32.dll", EntryPoint = "TaskDialogIndirect", CharSet = CharSet.Auto, SetLastError = true, PreserveSig = false)]
        static extern void TaskDialogIndirect(TaskDialogNativeMethods.TASKDIALOGCONFIG pTaskConfig, IntPtr pnButton, IntPtr pnRadioButton, IntPtr pVerificationFlagChecked);
        /// <summary>
        /// MessageBox serves two purposes: it is the fallback when TaskDialogIndirect is not
        /// exported, and it is the last resort when building the error dialog itself throws.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "MessageBox")]
        static extern int MessageBox(IntPtr hWnd, String text, String caption, uint type); [DllImport("user32.dll", EntryPoint = "GetActiveWindow")]
        static extern IntPtr GetActiveWindow();
        /// <summary>
        /// This shows an information-icon dialog with no checkbox, and the checkbox result is
        /// discarded.
        /// </summary>
        public static void Show(string mainInstruction, string content = "", string title = "", string footer = "")
        {
            TaskDialog dialog = new TaskDialog();
            dialog.MainInstruction = mainInstruction;
            dialog.MainIcon = ICON.INFORMATION;
            dialog.Content = content;
            dialog.WindowTitle = title;
            dialog.Footer = footer;
            dialog.Show();
        }
        /// <summary>
        /// Shows an information dialog with a checkbox (CheckBox verificationText) in it.
        /// The string verificationText is the text next to the checked element.
        /// The state of the checkbox is returned from this function. True if it is checked.
        /// </summary>
        /// <param name="mainInstruction">Main information</param>
        /// <param name="verificationText">Text next to custom CheckBox</param>
        /// <returns>True if the checkbox is checked</returns>
        public static bool ShowWithCheckBox(string mainInstruction, string content = "", string title = "",
            string verificationText = "")
        {
            // Show() always sets TDF_VERIFICATION_FLAG_CHECKED, so the checkbox starts checked and
            // a caller that never touches it gets true. If verificationText is empty, no checkbox
            // is shown.
            TaskDialog dialog = new TaskDialog();
            dialog.MainInstruction = mainInstruction;
            dialog.MainIcon = ICON.INFORMATION;
            dialog.Content = content;
            dialog.WindowTitle = title;
            dialog.VerificationText = verificationText;
            return dialog.Show();
        }

        /// <summary>
        /// Shows a special-case task dialog, useful for critical errors, such as
        /// COMExceptions and Win32Exceptions.
        /// </summary>
        /// <param name="mainInstruction">The main instruction for the Task Dialog</param>
        /// <param name="content">The content for the Task Dialog</param>
        /// <param name="exception">An Exception object</param>
        public static void ShowSpecial(string mainInstruction, string content, Exception exception)
        {
            TaskDialog dialog = new TaskDialog();
            dialog.MainInstruction = mainInstruction;
            dialog.MainIcon = ICON.ERROR;
            dialog.Content = content;
            // Exception details go into the expander, so the user sees only the content text until
            // they expand it.
            dialog.ExpandedInformation =
                exception.Message + "\n\n" +
                GetDescription(exception);

            // The window title is fixed here and ignores any title a caller might want.
            dialog.WindowTitle = "Pyramid CRM Connect 2";
            // The footer reports the process bitness, because COM and native interop failures
            // often depend on it.
            dialog.Footer = (Environment.Is64BitProcess ?
                "Processen använder 64 bitar." : "Processen använder 32 bitar.");

            dialog.Show();
        }

        /// <summary>
        /// Shows an error dialog based on the specified exception.
        /// </summary>
        /// <param name="pyramid">Pyramid used</param>
        /// <param name="exception">The exception</param>
        public static void Show(string mainInstruction, Exception exception, Pyramid pyramid = null)
        {
            // Any failure while building or showing the error dialog falls through to the plain
            // MessageBox below, which reports both the original and the new exception.
            try
            {
                // Special cases for COM exceptions or .NET errors.
                if ((exception is COMException && ((COMException)exception).ErrorCode == 
                    -2147023174) || exception is FormatException)
                {
                    // Only this COM error code or a FormatException takes the special path. Every
                    // other exception, including other COMExceptions, uses the normal dialog
                    // further down.
                    ShowSpecial("Pyramid slutade att fungera.",
                        "Ett systemfelsmeddelande bör ha visats.", exception); 

                    // The pyramid object is released only on the special path. On the normal path
                    // it is left untouched, and a null pyramid is allowed.
                    if (pyramid != null)
                        pyramid.ReleaseObject();
                    // Returning here keeps the normal dialog from appearing as a second dialog for
                    // the same error.
                    return;
                }

                TaskDialog dialog = new TaskDialog();
                dialog.MainInstruction = mainInstruction;
                dialog.MainIcon = ICON.ERROR;
                // Unlike ShowSpecial, the details go straight into the content, so they are
                // visible without expanding.
                dialog.Content = exception.Message + "\n\n" + GetDescription(exception);

                dialog.WindowTitle = "Pyramid CRM Connect 2";
                dialog.Footer = (Environment.Is64BitProcess ?
                    "Processen använder 64 bitar." : "Processen använder 32 bitar.");
                dialog.Show();
            }
            catch (Exception myEx)
            {
                // A type of 0 is MB_OK with no icon. This path does not depend on comctl32 at all.
                MessageBox(GetActiveWindow(), 
                    "Ett fel inträffade.\n" + exception.ToString() + "\n\nNär detta fel behandlades inträffade ett nytt fel:\n" 
                    + myEx.ToString(), "Pyramid CRM Connect 2 (TaskDialog.cs)", 0x00000000);
            }
        }

        /// <summary>
        /// Internal method to actually display the Task Dialog
        /// </summary>
        /// <returns>A boolean representing the state of the CheckBox element in the Task Dialog</returns>
        public bool Show()
        {
            TaskDialogNativeMethods.TASKDIALOGCONFIG config = new TaskDialogNativeMethods.TASKDIALOGCONFIG();
            // comctl32 checks cbSize against the layout it expects, so it must come from the
            // marshaled size of this exact class. Adding, removing or reordering fields changes
            // the size and breaks the call.
            config.cbSize = (uint)Marshal.SizeOf(config);
            // This is the only flag ever set, so whenever a checkbox appears it starts checked.
            // TDF_EXPANDED_BY_DEFAULT is not set, so expanded information always starts collapsed.
            config.dwFlags = TaskDialogNativeMethods.TASKDIALOG_FLAGS.TDF_VERIFICATION_FLAG_CHECKED;
            config.pszMainInstruction = MainInstruction;
            // TDF_USE_HICON_MAIN is not set, so the union is read as a resource id rather than an
            // icon handle. The ICON values are the standard task dialog icon ids, and ICON.NONE
            // (0) shows no icon.
            config.MainIcon = new TaskDialogNativeMethods.TASKDIALOGCONFIG_ICON_UNION((int)MainIcon);
            config.pszContent = Content;
            config.pszExpandedInformation = ExpandedInformation;
            config.pszFooter = Footer;
            config.pszWindowTitle = WindowTitle;

            // When pszVerificationText stays null, the dialog shows no checkbox at all. An empty
            // VerificationText is treated the same way.
            if (!String.IsNullOrEmpty(VerificationText))
                config.pszVerificationText = VerificationText;

            // The dialog becomes modal to whichever window is active on the calling thread. If
            // there is none, the handle is zero and the dialog has no owner.
            config.hwndParent = GetActiveWindow();
            int pressedButton;
            int radioButton;
            bool verificationFlag = false;

            // With PreserveSig = false, a failing HRESULT from TaskDialogIndirect is thrown as an
            // exception. Only EntryPointNotFoundException is caught here, so any other failure
            // reaches the caller.
            try
            {
                TaskDialogIndirect
                    (config, out pressedButton, out radioButton, out verificationFlag);
            }
            catch (EntryPointNotFoundException)
            {
                // This OS doesn't have the TaskDialogIndirect functions.
                // (older systems use MessageBox instead)

                uint uType = 0x00000000;
                // Task dialog icons map to MessageBox icon flags: 0x10 is error, 0x30 is warning
                // and 0x40 is information. SHIELD and NONE are missing from the map, so they get a
                // plain box with no icon.
                Dictionary<ICON, uint> dict = new Dictionary<ICON, uint>()
                {
                    { ICON.ERROR, 0x00000010 },
                    { ICON.WARNING, 0x00000030 },
                    { ICON.INFORMATION, 0x00000040 }
                };

                // On a miss, TryGetValue overwrites uType with 0, which gives an OK-only box with
                // no icon.
                dict.TryGetValue(MainIcon, out uType);

                // The fallback joins every text field into one body, so empty fields leave blank
                // lines. A MessageBox has no checkbox, so on this path verificationFlag stays
                // false.
                MessageBox(config.hwndParent, MainInstruction + "\n\n\n" + Content +
                    "\n\n" + ExpandedInformation + "\n\n" + Footer, WindowTitle, uType);
            }

            // The returned value reflects the checkbox only when the task dialog was actually
            // shown.
            return verificationFlag;
        }

        /// <summary>
        /// Gets a description of the exception, recursively
        /// </summary>
        /// <param name="ex">the exception to extract information from</param>
        /// <returns>an information string</returns>
        static string GetDescription(dynamic ex)
        {
            // ex is dynamic, so type-specific properties such as NativeErrorCode or FileName are
            // resolved by name at run time. The switch below guards those lookups.
            string pExceptionText = ex.GetType().Name + "\n";

            // The match uses the simple type name only. A subclass with a different name falls
            // through and gets just the header line.
            switch ((string)ex.GetType().Name)
            {
                case "Win32Exception":
                    // ToString("x") prints lowercase hex without padding. A negative value prints
                    // its two's-complement bits, so -1 appears as "0xffffffff (-1)".
                    pExceptionText += "NativeErrorCode: 0x" + ex.NativeErrorCode.ToString("x") + " (" + ex.NativeErrorCode + ")\n";
                    break;
                case "COMException":
                    pExceptionText += "ErrorCode: 0x" + ex.ErrorCode.ToString("x") + " (" + ex.ErrorCode + ")\n";
                    break;
                case "SEHException":
                    pExceptionText += "ErrorCode: 0x" + ex.ErrorCode.ToString("x") + " (" + ex.ErrorCode + ")\n";
                    // Marshal.GetExceptionCode reads the code of the exception currently being
                    // handled on this thread. It does not read a property of ex.
                    int ExceptionCode = Marshal.GetExceptionCode();
                    pExceptionText += "ExceptionCode: 0x" + ExceptionCode.ToString("x") + " (" + ExceptionCode + ")\n";
                    break;
                case "FileNotFoundException":
                case "FileLoadException":
                    // FileName and FusionLog can be null. The concatenation then simply leaves the
                    // text after the label empty.
                    pExceptionText += "FileName: " + ex.FileName + '\n' + "FusionLog: " + ex.FusionLog + '\n';
                    break;
                case "ArgumentException":
                    pExceptionText += "ParamName: " + ex.ParamName + '\n';
                    break;
            }

            // A blank line separates the type-specific header from the stack frames.
            pExceptionText += '\n';

            // StackTrace
            var pStackTrace = new StackTrace(ex, true);
            // The frame count is 0 for an exception that was never thrown, so no frame lines are
            // added in that case.
            if (pStackTrace.FrameCount > 0)
            {
                StackFrame[] pFrames = pStackTrace.GetFrames();
                foreach (StackFrame pFrame in pFrames)
                {
                    pExceptionText += pFrame.GetMethod().Name;
                    // File and line information exist only when debugging symbols were found.
                    // Without them, each line shows just the method name.
                    if (pFrame.GetFileName() != null)
                    {
                        string FileName = Path.GetFileName(pFrame.GetFileName());
                        // Only arguments 1 and 2 are used, so a frame reads like "Run
                        // (Sync.cs:42)", with the directory stripped by Path.GetFileName.
                        pExceptionText += String.Format(" ({1}:{2})",
                        pFrame.GetMethod().Name, FileName, pFrame.GetFileLineNumber());
                    }
                    pExceptionText += '\n';
                }
            }

            // InnerException
            if (ex.InnerException != null)
            {
                // The method recurses once per inner exception, so the output lists the chain from
                // outermost to innermost. Each level repeats its message before its own
                // description.
                pExceptionText += "\nInre undantag:\n" + ex.InnerException.Message + "\n\n" +
                    GetDescription(ex.InnerException);
            }

            return pExceptionText;
        }

        public static void WriteToLog(string message)
        {
            // The source name has to be registered before WriteEntry can use it. Creating it needs
            // administrative rights, and once created the registration persists on the machine.
            string sSource = "Pyramid CRM Connect";
            string sLog = "Application";

            // SourceExists searches every event log. Without sufficient rights it can throw, and
            // nothing in this method catches that, so the caller sees the exception.
            if (!EventLog.SourceExists(sSource))
                EventLog.CreateEventSource(sSource, sLog);

            // The log name here must match sLog, the log the source was registered to. Every entry
            // written from this method is logged as Information.
            using (EventLog eventLog = new EventLog("Application"))
            {
                eventLog.Source = sSource;
                eventLog.WriteEntry(message, EventLogEntryType.Information);
            }
        }
    }
}
