/*
 * Ribbon callbacks keep the text and data number typed or chosen in two combo boxes in shared
 * fields, and fill both combos from lists. The insert methods place a text under a data number, in
 * Word as a named form field or in Excel as a named constant shown by the active cell.
 */
using Extensibility;
using Microsoft.Office.Core;
using System;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using System.Security;

namespace PyramidCRMConnect2
{
	public partial class Connect : IDTExtensibility2, IRibbonExtensibility
	{
		private void WordInsertField(dynamic window, string datanr, string text)
		{
			dynamic formFields = window.document.FormFields;
			int count = 0;
			// Form field indexes are one-based. With "A1" and "A1_1" present, count is 2 and the
			// new field becomes "A1_2".
			for (int i = 1; i <= formFields.Count; i++)
			{
				if (formFields.Item(i).Name.StartsWith(datanr)) count++;
			}

			var newField = formFields.Add(window.Selection.Range, 70); //wdFieldFormTextInput
			newField.Name = datanr + (count == 0 ? string.Empty : "_" + count);
			newField.Result = text;
		}

		private void ExcelInsertField(string datanr, string text)
		{
			// The name holds a string literal with quotes doubled, so He said "hi" becomes ="He
			// said ""hi"""; null text gives an empty literal.
			Application.Names.Add(Name: datanr, RefersTo: "=\"" + (text ?? string.Empty).Replace("\"", "\"\"") + "\"");
			Application.ActiveCell.Value = "=" + datanr;
		}

		public string GetFieldText(IRibbonControl control)
		{
			return ownFieldCurrentText;
		}
		[HandleProcessCorruptedStateExceptions]
		[SecurityCritical]
		public void OwnFieldComboChange(IRibbonControl control, string text)
		{
			// Each control id selects which stored value is updated.
			try
			{
				switch (control.Id)
				{
					case "FieldText":
						ownFieldCurrentText = text;
						break;
					case "FieldDataNbr":
						ownFieldCurrentDataNbr = text;
						break;
					default:
						throw new Exception("Oväntat kontroll-id: " + control.Id);
				}
			}
			catch (Exception e)
			{
				TaskDialog.Show("Ett fel inträffade.", e);
			}
			finally
			{
				// Collecting again after finalizers run also frees objects released by those
				// finalizers.
				GC.Collect();
				GC.WaitForPendingFinalizers();
				GC.Collect();
			}
		}

		public int GetItemCount(IRibbonControl control)
		{
			try
			{
				switch (control.Id)
				{
					case "FieldText":
						return ownFieldTexts.Count;
					case "FieldDataNbr":
						return ownFieldDataNbrs.Count;
					default:
						throw new Exception("Oväntat kontroll-id: " + control.Id);
				}
			}
			catch (Exception e)
			{
				TaskDialog.Show("Ett fel inträffade.", e);
				// Returning zero or an empty label keeps the ribbon supplied with a value after a
				// failure, including an out-of-range index.
				return 0;
			}
		}

		public string GetItemLabel(IRibbonControl control, int index)
		{
			try
			{
				switch (control.Id)
				{
					case "FieldText":
						return ownFieldTexts[index];
					case "FieldDataNbr":
						return ownFieldDataNbrs[index];
					default:
						throw new Exception("Oväntat kontroll-id: " + control.Id);
				}
			}
			catch (Exception e)
			{
				TaskDialog.Show("Ett fel inträffade.", e);
				return "";
			}
		}
	}
}
