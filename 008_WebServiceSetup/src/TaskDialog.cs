using System;
using System.Runtime.InteropServices;

namespace WebServiceSetup
{
	/// <summary>
	/// Windows' task dialog (comctl32's TaskDialogIndirect): information, errors with details and
	/// links, and a dialog with a check box.
	/// </summary>
	static class TaskDialog
	{
		public static class TaskDialogNativeMethods
		{
			[Flags]
			internal enum TASKDIALOG_FLAGS
			{
				TDF_ENABLE_HYPERLINKS = 0x0001,
				TDF_VERIFICATION_FLAG_CHECKED = 0x0100
			}

			/// <summary>
			/// Notifications that the dialog sends its callback.
			/// </summary>
			public enum TaskDialogNotifications : uint
			{
				TDN_HYPERLINK_CLICKED = 3
			}

			internal enum TD_ICON
			{
				TD_ERROR_ICON = unchecked((int)0xFFFE),
				TD_INFORMATION_ICON = unchecked((int)0xFFFD)
			}

			/// <summary>
			/// For a clicked link, lParam points to the link's HREF.
			/// </summary>
			public delegate int PFTASKDIALOGCALLBACK(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam, IntPtr lpRefData);

			/// <summary>
			/// The fields' order and packing are those comctl32 reads.
			/// </summary>
			[StructLayout(LayoutKind.Sequential, Pack = 4, CharSet = CharSet.Auto)]
			internal class TASKDIALOGCONFIG
			{
				internal uint cbSize;
				internal IntPtr hwndParent;
				internal IntPtr hInstance;
				internal TASKDIALOG_FLAGS dwFlags;
				internal int dwCommonButtons;
				[MarshalAs(UnmanagedType.LPWStr)]
				internal string pszWindowTitle;
				internal IntPtr MainIcon;
				[MarshalAs(UnmanagedType.LPWStr)]
				internal string pszMainInstruction;
				[MarshalAs(UnmanagedType.LPWStr)]
				internal string pszContent;
				internal uint cButtons;
				internal IntPtr pButtons;
				internal int nDefaultButton;
				internal uint cRadioButtons;
				internal IntPtr pRadioButtons;
				internal int nDefaultRadioButton;
				[MarshalAs(UnmanagedType.LPWStr)]
				internal string pszVerificationText;
				[MarshalAs(UnmanagedType.LPWStr)]
				internal string pszExpandedInformation;
				[MarshalAs(UnmanagedType.LPWStr)]
				internal string pszExpandedControlText;
				[MarshalAs(UnmanagedType.LPWStr)]
				internal string pszCollapsedControlText;
				internal IntPtr FooterIcon;
				[MarshalAs(UnmanagedType.LPWStr)]
				internal string pszFooter;
				internal PFTASKDIALOGCALLBACK pfCallback;
				internal IntPtr lpCallbackData;
				internal uint cxWidth;
			}

			[DllImport("comctl32.dll", CharSet = CharSet.Auto, SetLastError = true, PreserveSig = false)]
			internal static extern void TaskDialogIndirect([In] TASKDIALOGCONFIG pTaskConfig, out int pnButton, out int pnRadioButton, out bool pVerificationFlagChecked);

			[DllImport("user32.dll")]
			internal static extern IntPtr GetActiveWindow();
		}

		public static void Show(string mainInstruction, string content, string title, string footer)
		{
			Show(TaskDialogNativeMethods.TD_ICON.TD_INFORMATION_ICON, mainInstruction, content, "", title, footer, "", null);
		}

		/// <summary>
		/// The check box starts checked; its state when the dialog is closed is returned.
		/// </summary>
		public static bool ShowWithCheckBox(string mainInstruction, string content, string title, string verificationText)
		{
			return Show(TaskDialogNativeMethods.TD_ICON.TD_INFORMATION_ICON, mainInstruction, content, "", title, "", verificationText, null);
		}

		public static void ShowError(string mainInstruction, string content, string title)
		{
			ShowError(mainInstruction, content, "", title);
		}

		public static void ShowError(string mainInstruction, string content, string expandedInformation, string title)
		{
			ShowError(mainInstruction, content, expandedInformation, title, "", null);
		}

		/// <summary>
		/// The content may hold &lt;A HREF="..."&gt; links; callback gets the dialog's notifications,
		/// TDN_HYPERLINK_CLICKED when a link is clicked.
		/// </summary>
		public static void ShowError(string mainInstruction, string content, string expandedInformation, string title, string footer, TaskDialogNativeMethods.PFTASKDIALOGCALLBACK callback)
		{
			Show(TaskDialogNativeMethods.TD_ICON.TD_ERROR_ICON, mainInstruction, content, expandedInformation, title, footer, "", callback);
		}

		static bool Show(TaskDialogNativeMethods.TD_ICON icon, string mainInstruction, string content, string expandedInformation, string title, string footer, string verificationText, TaskDialogNativeMethods.PFTASKDIALOGCALLBACK callback)
		{
			var config = new TaskDialogNativeMethods.TASKDIALOGCONFIG();
			config.cbSize = (uint)Marshal.SizeOf(config);
			config.hwndParent = TaskDialogNativeMethods.GetActiveWindow();
			config.dwFlags = TaskDialogNativeMethods.TASKDIALOG_FLAGS.TDF_ENABLE_HYPERLINKS | TaskDialogNativeMethods.TASKDIALOG_FLAGS.TDF_VERIFICATION_FLAG_CHECKED;
			config.MainIcon = new IntPtr((int)icon);
			config.pszMainInstruction = mainInstruction;
			config.pszContent = content;
			config.pszExpandedInformation = expandedInformation;
			config.pszWindowTitle = title;
			config.pszFooter = footer;
			// With no verification text the dialog shows no check box.
			if (!String.IsNullOrEmpty(verificationText))
				config.pszVerificationText = verificationText;
			config.pfCallback = callback;
			int button, radioButton;
			bool verificationChecked;
			TaskDialogNativeMethods.TaskDialogIndirect(config, out button, out radioButton, out verificationChecked);
			return verificationChecked;
		}

		/// <summary>
		/// The exception's type, stack trace and inner exceptions, for an error's details.
		/// </summary>
		public static string GetDescription(Exception ex)
		{
			string description = ex.GetType().Name + "\n\n" + ex.StackTrace;
			if (ex.InnerException != null)
				description += "\n\nInre undantag:\n" + ex.InnerException.Message + "\n\n" + GetDescription(ex.InnerException);
			return description;
		}
	}
}
