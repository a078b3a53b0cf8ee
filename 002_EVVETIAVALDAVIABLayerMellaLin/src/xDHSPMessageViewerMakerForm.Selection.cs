/*
 * Event handlers keep the form's detail controls in step with what the user selects. A tab change
 * moves the message combo box to the same index. Picking a row in either list view copies that
 * row's columns into the matching text boxes. For lock status rows, the state number is also
 * decoded into a checked list box. Dispose releases the designer's component container before the
 * base form cleans up.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    using System;
    using System.Windows.Forms;

    public partial class xDHSPMessageViewerMakerForm : Form
    {
        #region xDHSPMessageViewerMakerForm designer elements

        /// <summary>
        /// Keeps the message combo box on the same index as the active tab, one to one for tabs 0
        /// to 18.
        /// </summary>
        private void tabControl1_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Any index outside 0 to 18 (for example -1, when no tab is selected) matches no case
            // and leaves the combo box unchanged. The combo box must hold an item at each index
            // used, or WinForms throws ArgumentOutOfRangeException.
            switch (this.tabControl1.SelectedIndex)
            {
                case 0: this.comboBoxListOfMessages.SelectedIndex = 0;
                    break;

                case 1: this.comboBoxListOfMessages.SelectedIndex = 1;
                    break;

                case 2: this.comboBoxListOfMessages.SelectedIndex = 2;
                    break;

                case 3: this.comboBoxListOfMessages.SelectedIndex = 3;
                    break;

                case 4: this.comboBoxListOfMessages.SelectedIndex = 4;
                    break;

                case 5: this.comboBoxListOfMessages.SelectedIndex = 5;
                    break;

                case 6: this.comboBoxListOfMessages.SelectedIndex = 6;
                    break;

                case 7: this.comboBoxListOfMessages.SelectedIndex = 7;
                    break;

                case 8: this.comboBoxListOfMessages.SelectedIndex = 8;
                    break;

                case 9: this.comboBoxListOfMessages.SelectedIndex = 9;
                    break;

                case 10: this.comboBoxListOfMessages.SelectedIndex = 10;
                    break;

                case 11: this.comboBoxListOfMessages.SelectedIndex = 11;
                    break;

                case 12: this.comboBoxListOfMessages.SelectedIndex = 12;
                    break;

                case 13: this.comboBoxListOfMessages.SelectedIndex = 13;
                    break;

                case 14: this.comboBoxListOfMessages.SelectedIndex = 14;
                    break;

                case 15: this.comboBoxListOfMessages.SelectedIndex = 15;
                    break;

                case 16: this.comboBoxListOfMessages.SelectedIndex = 16;
                    break;

                case 17: this.comboBoxListOfMessages.SelectedIndex = 17;
                    break;

                case 18: this.comboBoxListOfMessages.SelectedIndex = 18;
                    break;
            }
            
        }
        /// <summary>
        /// Fills the lock status detail fields from the single selected row and decodes its state
        /// bits.
        /// </summary>
        private void listViewLockStatuscmd0030_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
        {
            // The event fires on both selection and deselection. With zero or several rows
            // selected, nothing runs and the fields keep their previous values.
            if (this.listViewLockStatuscmd0030.SelectedItems.Count == 1)
            {
                // Columns map in order: 0 device ID through 8 lock state. Each row must have at
                // least ten subitems, because column 9 is read below.
                this.textBoxDeviceIDcmd0030.Text = this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[0].Text;
                this.textBoxBatteryLevelcmd0030.Text = this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[1].Text;
                this.textBoxBatteryStatecmd0030.Text = this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[2].Text;
                this.textBoxLockHWFlagscmd0030.Text = this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[3].Text;
                this.textBoxLockFunctioncmd0030.Text = this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[4].Text;
                this.textBoxOdometercmd0030.Text = this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[5].Text;
                this.textBoxLastKeyPresscmd0030.Text = this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[6].Text;
                this.textBoxOpeningscmd0030.Text = this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[7].Text;
                // This text is then parsed as an unsigned 16-bit number. Non-numeric text throws
                // FormatException, and values above 65535 throw OverflowException.
                this.textBoxLockStatecmd0030.Text = this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[8].Text;
                //set the checklistbox 
                UInt16 state = Convert.ToUInt16(this.textBoxLockStatecmd0030.Text);
                // BeginUpdate holds off repainting until EndUpdate, so the twelve check changes
                // redraw once.
                this.checkedListBoxLockStatecmd0030.BeginUpdate();
                UInt16 mask = 1;

                // Bit i of the state drives item i, for bits 0 to 11. The list must have at least
                // twelve items, and bits 12 to 15 are never shown. Example: state 5 is binary 101,
                // so items 0 and 2 are checked and the other ten are cleared.
                for (UInt16 i = 0; i <= 11; i++)
                {
                    // The bit test compares the masked value with the mask itself, so a set bit
                    // gives true.
                    if ((state & (mask << i)) == (mask << i))
                    {
                        
                        this.checkedListBoxLockStatecmd0030.SetItemChecked((int)i, true);
                    }
                    else
                    {
                        this.checkedListBoxLockStatecmd0030.SetItemChecked((int)i, false);
                    }
                }
                this.checkedListBoxLockStatecmd0030.EndUpdate();

                // Clearing first makes the loop below rebuild the model text from nothing instead
                // of appending to the last row's text.
                this.textBoxLockModelcmd0030.Text = "";
                if (null != this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[9].Text)
                {
                    // Copies column 9 one character at a time. The result equals the column's
                    // text.
                    for (int i = 0; i < this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[9].Text.Length; i++)
                    {
                        this.textBoxLockModelcmd0030.Text += this.listViewLockStatuscmd0030.SelectedItems[0].SubItems[9].Text[i];
                    }
                }

            }
        }

        /// <summary>
        /// Fills the lock identification fields from the single selected row. Nothing happens when
        /// zero or several rows are selected.
        /// </summary>
        private void listViewLockIdentificationcmd0023_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
        {
            if (this.listViewLockIdentificationcmd0023.SelectedItems.Count == 1)
            {
                // Columns 0 to 9 go in order from lock ID to Zigbee MAC, so each row needs at
                // least ten subitems.
                this.textBoxLockIDcmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[0].Text;
                this.textBoxNodeIDcmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[1].Text;
                this.textBoxProductStringcmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[2].Text;
                this.textBoxLockFWVersioncmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[3].Text;
                this.textBoxAVRVersioncmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[4].Text;
                this.textBoxAVRBootVersioncmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[5].Text;
                this.textBoxEmberVersioncmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[6].Text;
                this.textBoxLockBootVersioncmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[7].Text;
                this.textBoxConfigTimeStampcmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[8].Text;
                this.textBoxZigbeeMACcmd0023.Text = this.listViewLockIdentificationcmd0023.SelectedItems[0].SubItems[9].Text;
            }
            
        }
        #endregion xDHSPMessageViewerMakerForm designer elements

        #region Disposal
        /// <summary>
        /// Disposes the designer's component container only when called with disposing true,
        /// meaning from Dispose() rather than from a finalizer.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The container may be null when the designer created no components, so it is checked
            // before use.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            // The base form's cleanup always runs, whether or not components were disposed.
            base.Dispose(disposing);
        }

        #endregion Disposal
    }
}
