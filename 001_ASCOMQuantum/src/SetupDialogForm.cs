/*
 * Builds a modal Windows Forms dialog that works directly on FilterWheel's static fields. The
 * constructor clears the changed flags and lays out a details label, then one name box and one
 * offset box per entry of sFilterNames. OK_Click parses every offset before writing anything, so
 * one bad entry leaves all fields as they were and keeps the dialog open. Only when all rows parse
 * does it write them back and close with DialogResult.OK.
 */
using System;
using System.Windows.Forms;

namespace ASCOM.Quantum
{
  /// <summary>
  /// Shows the unit's details and one filter name and focus offset per position to edit. OK stores
  /// the edits in FilterWheel and raises its changed flags; Cancel leaves both flags false.
  /// </summary>
  public class SetupDialogForm : Form
  {
    /// <summary>
    /// Both arrays are sized from sFilterNames when the form is created, so iFocusOffsets must have
    /// at least as many entries.
    /// </summary>
    private readonly TextBox[] names = new TextBox[FilterWheel.sFilterNames.Length];
    private readonly TextBox[] offsets = new TextBox[FilterWheel.sFilterNames.Length];

    public SetupDialogForm()
    {
      // The flags are cleared on each open, so afterwards they describe only this dialog's edits.
      FilterWheel.bFilterNamesChanged = false;
      FilterWheel.bFocusOffsetsChanged = false;
      Text = "Quantum FilterWheel Setup";
      AutoSize = true;
      AutoSizeMode = AutoSizeMode.GrowAndShrink;
      TableLayoutPanel table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true };
      Label details = new Label { AutoSize = true, Text = "Serial number: " + FilterWheel.sFW_SN +
        "\nFirmware version: " + FilterWheel.sFW_Ver + "\nDriver version: " + new FilterWheel().DrvVersion };
      table.Controls.Add(details);
      table.SetColumnSpan(details, 2);
      table.Controls.Add(new Label { AutoSize = true, Text = "Filter name" });
      table.Controls.Add(new Label { AutoSize = true, Text = "Focus offset" });
      for (int i = 0; i < names.Length; i++)
      {
        // The names name0, name1… and offset0, offset1… let code find a row's boxes through
        // Controls.Find.
        names[i] = new TextBox { Name = "name" + i, Text = FilterWheel.sFilterNames[i] };
        offsets[i] = new TextBox { Name = "offset" + i, Text = FilterWheel.iFocusOffsets[i].ToString() };
        table.Controls.Add(names[i]);
        table.Controls.Add(offsets[i]);
      }
      Button ok = new Button { Text = "OK" };
      ok.Click += OK_Click;
      // The Cancel button closes the form through its DialogResult without a handler. OK has none,
      // so its handler can keep the form open.
      Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
      table.Controls.Add(ok);
      table.Controls.Add(cancel);
      AcceptButton = ok;
      CancelButton = cancel;
      Controls.Add(table);
    }

    private void OK_Click(object sender, EventArgs e)
    {
      // Offsets are parsed into a separate array first, so a bad entry leaves every FilterWheel
      // field unchanged.
      int[] newOffsets = new int[offsets.Length];
      for (int i = 0; i < offsets.Length; i++)
      {
        if (!int.TryParse(offsets[i].Text, out newOffsets[i]))
        {
          MessageBox.Show(this, "A focus offset must be a whole number.", Text);
          offsets[i].Focus();
          return;
        }
      }
      for (int i = 0; i < names.Length; i++)
      {
        // "|=" keeps a flag raised once any row differs. For example, changing only offset1 from
        // 10 to 42 sets bFocusOffsetsChanged and leaves bFilterNamesChanged false.
        FilterWheel.bFilterNamesChanged |= names[i].Text != FilterWheel.sFilterNames[i];
        FilterWheel.bFocusOffsetsChanged |= newOffsets[i] != FilterWheel.iFocusOffsets[i];
        FilterWheel.sFilterNames[i] = names[i].Text;
        FilterWheel.iFocusOffsets[i] = newOffsets[i];
      }
      // Setting DialogResult on a modal form closes it and makes ShowDialog return OK.
      DialogResult = DialogResult.OK;
    }
  }
}
