using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Resources;
using System.Diagnostics;
using System.Reflection;
using System.Threading;
using System.Windows.Threading;
using System.Windows.Input;
using System.Security.Cryptography;
using System.Xml;

using accyBT;
using accycp;
using InTheHand.Net.Sockets;
using InTheHand.Net;
using rs232;
using accyUtils;
using System.Security.Cryptography.Xml;
using System.Collections;
using apsUtils;

namespace Accessory.Programming.Software
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class Main
    {
        ///<summary>
        /// Update the Configuration window with codeplug data from the codeplug dictionary.
        ///</summary>
        public void UpdateCodeplugControls()
        {
            // sName is assigned for each element shown but never read below; lbl is reused across
            // iterations and reassigned before use in every branch that touches it.
            string sName = "";
            TextBox lbl = null;

            // Any exception ends the whole loop, so elements after the failing one keep whatever
            // their controls showed before; the error is logged and then shown through the
            // Dispatcher at Background priority.
            try
            {
                // Setting a control's value here raises the change handlers attached in the Add*
                // methods, which write the shown value back into value[0]; for a reserved entry
                // that means the default shown in the control can replace the reserved value in
                // the dictionary.
                foreach (var cpElement in codeplug.cpDict)
                {
                    // Only elements that belong to the connected product and are flagged to be
                    // shown are refreshed; all others are skipped untouched.
                    if (cpElement.Value.product == apsInfo.product && cpElement.Value.show)
                    {
                        sName = cpElement.Value.label;
                        // This one checkbox is matched by product, control type and exact label
                        // text, and is handled before the generic type switch so the generic
                        // CheckBox branch never runs for it.
                        if (cpElement.Value.product == (byte)ProductType.SEP_XPR7350E && cpElement.Value.control is CheckBox && cpElement.Value.label == "Custom Speaker Profile")
                        {
                            // Retrieve customer setting profile value for this special case. This gets set in BLE connect.
                            if (cpElement.Value.value != null && cpElement.Value.value[0] == (decimal)CustomerConfigProfileType.CUSTOM_SPK)
                            {
                                // Only the stored profile value equal to CUSTOM_SPK checks the
                                // box; a null value array or any other first value leaves it
                                // unchecked.
                                Configuration.SpkProfileUIElements.SpkProfileCheckBox.IsChecked = true;
                            }
                            else
                            {
                                Configuration.SpkProfileUIElements.SpkProfileCheckBox.IsChecked = false;
                            }
                        }
                        else if (cpElement.Value.type == "ComboBox")
                        {
                            // For combo boxes, itemValues runs parallel to the items added in
                            // AddComboBox, so a matching index in itemValues is also the index to
                            // select.
                            ComboBox cbx = (ComboBox)cpElement.Value.control;
                            lbl = (TextBox)cpElement.Value.controlLbl;
                            // A reserved value means the device holds no usable setting; the
                            // default is shown instead, read-only, with a red label as the error
                            // mark.
                            if (cpElement.Value.value[0] == (decimal)APSCodePlug.reserved) //0xDEADDEAD
                            {
                                // Example: with itemValues {0, 1, 2} and defaultValue[0] = 1 the
                                // loop stops at i = 1 and selects the second item. If no entry
                                // matches the default, the label colour, enabled state and
                                // selection are all left as they were.
                                for (int i = 0; i < cpElement.Value.itemValues.Length; i++)
                                {
                                    if (cpElement.Value.itemValues[i] == cpElement.Value.defaultValue[0])
                                    {
                                        lbl.Foreground = Brushes.Red; //error
                                        cbx.IsEnabled = false;
                                        cbx.SelectedIndex = i;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                // Same index search as above but against the device value; when
                                // nothing matches, the combo box keeps its previous selection and
                                // label colour.
                                for (int i = 0; i < cpElement.Value.itemValues.Length; i++)
                                {
                                    if (cpElement.Value.itemValues[i] == cpElement.Value.value[0])
                                    {
                                        lbl.Foreground = Brushes.Black;
                                        // The talk-permit delay combo is enabled only when the
                                        // companion checkbox is checked, and only for the two MTP
                                        // product types; for other products it is neither enabled
                                        // nor disabled here.
                                        if (cpElement.Value.label == "Suppress Talk Permit Tone Delay Time (MS)")
                                        {
                                            if (apsInfo.product == (byte)ProductType.APS_MTP_850 || apsInfo.product == (byte)ProductType.APS_MTP_3000)
                                            {
                                                // The key is built from the product byte in decimal,
                                                // for example product 12 gives
                                                // "TALK_PERMIT_TONE_12"; a missing key leaves the
                                                // delay combo disabled, and the cast assumes the
                                                // companion element's control is a CheckBox.
                                                if (codeplug.cpDict.TryGetValue("TALK_PERMIT_TONE_" + apsInfo.product.ToString(), out Element talkPermitTone) && ((CheckBox)talkPermitTone.control).IsChecked == true)
                                                {
                                                    cbx.IsEnabled = true;
                                                }
                                                else
                                                {
                                                    cbx.IsEnabled = false;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            cbx.IsEnabled = true;
                                        }
                                        // SelectedIndex is set after IsEnabled, and its
                                        // SelectionChanged event writes the same item value back
                                        // into value[0].
                                        cbx.SelectedIndex = i;
                                        break;
                                    }
                                }
                            }
                        }
                        else if (cpElement.Value.type == "NumericUpDown")
                        {
                            NumericUpDown nud = (NumericUpDown)cpElement.Value.control;
                            lbl = (TextBox)cpElement.Value.controlLbl;
                            // Values are checked against the element's inclusive range. Example:
                            // minimum 0, maximum 10 and value 12 fails the check, so the label
                            // turns red, the control is disabled and the default is shown.
                            if (cpElement.Value.value[0] == (decimal)APSCodePlug.reserved || cpElement.Value.value[0] < cpElement.Value.minimum || cpElement.Value.value[0] > cpElement.Value.maximum) //0xDEADDEAD
                            {
                                lbl.Foreground = Brushes.Red; //error
                                nud.IsEnabled = false;
                                // The decimal default is cast to int, which drops any fractional
                                // part toward zero before it reaches the control.
                                nud.Value = (int)cpElement.Value.defaultValue[0];
                            }
                            else
                            {
                                lbl.Foreground = Brushes.Black;
                                nud.IsEnabled = true;
                                // The cast matches the int range of NumericUpDown; the values in
                                // range were checked above against minimum and maximum as
                                // decimals.
                                nud.Value = (int)cpElement.Value.value[0];
                            }

                        }
                        else if (cpElement.Value.type == "HexNumericUpDown")
                        {
                            HexUpDown hexUpDown = (HexUpDown)cpElement.Value.control;
                            lbl = (TextBox)cpElement.Value.controlLbl;
                            // Same reserved and range test as the numeric branch, but the shown
                            // value is cast to uint for the hexadecimal control.
                            if (cpElement.Value.value[0] == (decimal)APSCodePlug.reserved || cpElement.Value.value[0] < cpElement.Value.minimum || cpElement.Value.value[0] > cpElement.Value.maximum) //0xDEADDEAD
                            {
                                lbl.Foreground = Brushes.Red; //error
                                hexUpDown.IsEnabled = false;
                                hexUpDown.Value = (uint)cpElement.Value.defaultValue[0];
                            }
                            else
                            {
                                lbl.Foreground = Brushes.Black;
                                hexUpDown.IsEnabled = true;
                                hexUpDown.Value = (uint)cpElement.Value.value[0];
                            }
                        }
                        else if (cpElement.Value.type == "CheckBox")
                        {
                            CheckBox cb = (CheckBox)cpElement.Value.control;
                            lbl = (TextBox)cpElement.Value.controlLbl;
                            // For this one label the remote model is asked from the device before
                            // the checkbox is drawn, because whether it is shown depends on that
                            // model.
                            if (cpElement.Value.label == "Send Channel Control Powerup")
                            {
                                // Only these four product types send the model request; for every
                                // other product rt_model keeps whatever value it had from earlier.
                                if (apsInfo.product == (byte)ProductType.APS_XPR5380  ||
                                    apsInfo.product == (byte)ProductType.APS_XPR6550  ||
                                    apsInfo.product == (byte)ProductType.APS_XPR7550 ||
                                    apsInfo.product == (byte)ProductType.XTL_PLUS_XPR8300) //For 2.1 and 1.9 model CP
                                {
                                    // rt_model is reset first so the wait loop below can tell a
                                    // fresh answer from a stale one.
                                    rt_model = (byte)RemoteControlMode.UNKNOWN;

                                    // The payload holds a single feature code at FIELD_RT_MODEL;
                                    // the full frame is the ACCY header length plus that payload.
                                    byte[] ComboBuf = new byte[PayloadLength.ACC_RT_MODEL_LEN];
                                    AccyUtils.writeByte(ComboBuf, (int)PayloadIndex.FIELD_RT_MODEL, (byte)RemoteControlModelFeature.GET_REMOTE_CTRL_RT_MODEL);
                                    byte[] Buf = new byte[PayloadLength.ACC_FRAME_HEADER_LEN + ComboBuf.Length];

                                    // Construct the new ACCY protocol buffer.
                                    AccyUtils.ConstructACMPRequest(Buf, (byte)PayloadIndex.OPCODE_LSB, (byte)PayloadIndex.OPCODE_MSB, (byte)AccyRPF.RPF_CODEPLUG, ComboBuf);

                                    // After the request is written, the loop polls rt_model up to
                                    // 50 times with 100 ms sleeps, so it waits at most about 5
                                    // seconds, and stops as soon as rt_model is no longer UNKNOWN.
                                    // If no answer arrives, rt_model stays UNKNOWN and the
                                    // checkbox is shown normally.
                                    currentDevice.writeData(Buf);
                                    for (int scnt = 0; scnt < 50; scnt++)
                                    {
                                        Thread.Sleep(100);
                                        if (rt_model != (byte)RemoteControlMode.UNKNOWN)
                                        {
                                            break;
                                        }
                                    }
                                }
                            }
                            // The checkbox is hidden and cleared only when the reported model is
                            // one of the five listed models, the channel knob feature reports
                            // UNSUPPORTED, and the label is "Send Channel Control Powerup"; all
                            // three must hold.
                            if ((rt_model == (byte)RemoteControlMode.XTL_2_1ghz || rt_model == (byte)RemoteControlMode.XTL_1_9ghz ||
                                 rt_model == (byte)RemoteControlMode.APX_7000_ND || rt_model == (byte)RemoteControlMode.APX_7000_LITE || rt_model == (byte)RemoteControlMode.RLN6008)
                                 && channel_knob_support == (byte)OptionalFeatureVersion.UNSUPPORTED && cpElement.Value.label == "Send Channel Control Powerup")
                            {
                                // Clearing both Text and Tag on the label also blanks what the
                                // mouse-over help finds for it, since tbx_MouseEnter looks up the
                                // description by Tag.
                                lbl.Text = string.Empty;
                                lbl.Tag = string.Empty;
                                cb.Visibility = Visibility.Hidden;
                                cb.IsEnabled = false;
                                // Setting IsChecked to false raises Unchecked, so the handler
                                // writes 0 into value[0] for this element.
                                cb.IsChecked = false;
                            }
                            else
                            {
                                // Stored checkbox values are 0 for unchecked and 1 for checked;
                                // the reserved value gets the error state, and any other value
                                // leaves the checkbox and label exactly as they were.
                                if (cpElement.Value.value[0] == 0)
                                {
                                    lbl.Foreground = Brushes.Black; //OK
                                    cb.IsEnabled = true;
                                    cb.IsChecked = false;
                                }
                                else if (cpElement.Value.value[0] == 1)
                                {
                                    lbl.Foreground = Brushes.Black; //OK
                                    cb.IsEnabled = true;
                                    cb.IsChecked = true;
                                }
                                else if (cpElement.Value.value[0] == (decimal)APSCodePlug.reserved)
                                {
                                    lbl.Foreground = Brushes.Red; //error
                                    cb.IsEnabled = false;
                                    cb.IsChecked = false;
                                }
                            }

                        }
                        else if (cpElement.Value.type == "TextBox")
                        {
                            TextBox tbx = (TextBox)cpElement.Value.control;
                            lbl = (TextBox)cpElement.Value.controlLbl;
                            // Text fields show their words through HexWords using the element's
                            // size; a reserved value shows the default words instead.
                            if (cpElement.Value.value[0] == (decimal)APSCodePlug.reserved)
                            {
                                lbl.Foreground = Brushes.Red; //error
                                // In the reserved case it is the label that is disabled here, and
                                // the text box keeps its prior enabled state.
                                lbl.IsEnabled = false;
                                tbx.Text = HexWords(cpElement.Value.defaultValue, cpElement.Value.size);
                            }
                            else
                            {
                                lbl.Foreground = Brushes.Black;
                                tbx.IsEnabled = true;
                                tbx.Text = HexWords(cpElement.Value.value, cpElement.Value.size);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Create a WPF label of one 'line' (as described in file packeValue.design.cp
        ///</summary>
        private void AddLabel(Element cpElement)
        {
            try
            {
                // The label is a borderless, read-only TextBox rather than a Label, and it carries
                // the element's tag so the mouse handlers can find its description.
                TextBox lbl = new TextBox();
                lbl.Tag = cpElement.tag;
                lbl.Background = Brushes.White;
                lbl.IsReadOnly = true;
                lbl.Text = cpElement.label;
                lbl.Width = 350;
                lbl.Height = 30;
                lbl.HorizontalAlignment = HorizontalAlignment.Right;
                lbl.VerticalContentAlignment = VerticalAlignment.Center;
                lbl.FontSize = 11;

                lbl.TextAlignment = TextAlignment.Right;
                lbl.BorderThickness = new Thickness(bottom: 0, left: 0, right: 0, top: 0);
                // Mouse enter and leave open and close the shared help popup with this element's
                // description.
                lbl.MouseEnter += new MouseEventHandler(tbx_MouseEnter);
                lbl.MouseLeave += new MouseEventHandler(tbx_MouseLeave);

                // Storing the label on the element is what later lets UpdateCodeplugControls
                // recolour it; without this, its cast of controlLbl would yield null and setting
                // Foreground would throw.
                cpElement.controlLbl = lbl;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Create a WPF textbox of one 'line' (as described in file packeValue.design.cp
        ///</summary>
        private void AddTextBox(Element cpElement)
        {
            try
            {
                // Text fields are display only: no Tag is set and no change handler is attached,
                // so nothing typed here reaches the codeplug dictionary.
                TextBox tbx = new TextBox();
                tbx.IsReadOnly = true;
                tbx.Background = Brushes.White;
                // The initial text comes from the element's current value, formatted by HexWords
                // with the element's size.
                tbx.Text = HexWords(cpElement.value, cpElement.size);
                tbx.Width = 150;
                tbx.Height = 20;
                tbx.FontSize = 11;
                tbx.HorizontalAlignment = HorizontalAlignment.Left;
                tbx.HorizontalContentAlignment = HorizontalAlignment.Left;
                tbx.VerticalContentAlignment = VerticalAlignment.Center;

                cpElement.control = tbx;

                // The box is already read-only from above, so the edit flag leaves it unchanged.
                if (cpElement.edit == true)
                {
                    tbx.IsReadOnly = true;
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Create a WPC combo box of one 'line' (as described in file packeValue.design.cp
        ///</summary>
        private void AddComboBox(Element cpElement)
        {
            try
            {
                ComboBox cbx = new ComboBox();
                // Item text is added in order, which keeps each visible item at the same index as
                // its number in itemValues.
                for (int i = 0; i < cpElement.items.Length; i++)
                {
                    cbx.Items.Add(cpElement.items[i]);
                }
                cbx.Tag = cpElement.tag;
                cbx.Width = 200;
                cbx.Height = 22;
                cbx.FontSize = 11;
                cbx.Background = Brushes.White;
                cbx.HorizontalAlignment = HorizontalAlignment.Left;

                // The first item whose value equals defaultValue[0] is selected; when none
                // matches, the combo box starts with no selection.
                for (int i = 0; i < cpElement.itemValues.Length; i++)
                {
                    if (cpElement.itemValues[i] == cpElement.defaultValue[0])
                    {
                        cbx.SelectedIndex = i;
                        break;
                    }
                }

                // The handler is attached after the default selection is set, so building the
                // control does not write the default into value[0].
                cbx.SelectionChanged += new SelectionChangedEventHandler(comboxBox_SelectedIndexChanged);

                cpElement.control = cbx;

                // When the element's edit flag is true, the combo box starts disabled;
                // UpdateCodeplugControls may enable it again later.
                if (cpElement.edit == true)
                {
                    cbx.IsEnabled = false;
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Create a WPF numeric up/down of one 'line' (as described in file packeValue.design.cp
        ///</summary>
        private void AddNumericUpDown(Element cpElement)
        {
            try
            {
                // The range given to the control comes straight from the element, the same minimum
                // and maximum that UpdateCodeplugControls tests values against.
                NumericUpDown nud = new NumericUpDown(cpElement.minimum, cpElement.maximum);
                nud.Tag = cpElement.tag;
                // The step is cast to int, so a fractional step is truncated toward zero.
                nud.Increment = (int)cpElement.step;
                nud.HorizontalAlignment = HorizontalAlignment.Left;
                nud.Background = Brushes.White;
                nud.Width = 90;
                nud.Height = 20;
                // The handler does not check which property changed, so every property
                // notification from the control writes its current Value into value[0].
                nud.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(numericUpDown_ValueChanged);

                cpElement.control = nud;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Create a WPF hexidecimal numeric up/down of one 'line' (as described in file packeValue.design.cp
        ///</summary>
        private void AddHexUpDown(Element cpElement)
        {
            try
            {
                HexUpDown hex = new HexUpDown(cpElement.minimum, cpElement.maximum);
                hex.Tag = cpElement.tag;
                // Unlike the numeric control, the step is passed on without an int cast.
                hex.Increment = cpElement.step;
                hex.HorizontalAlignment = HorizontalAlignment.Left;
                hex.Background = Brushes.White;
                hex.Width = 100;
                hex.Height = 20;
                // As with the numeric control, any property notification copies the current Value
                // into the dictionary.
                hex.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(hexUpDown_ValueChanged);

                cpElement.control = hex;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Create a WPF checkbox of one 'line' (as described in file packeValue.design.cp
        ///</summary>
        private void AddCheckBox(Element cpElement)
        {
            try
            {
                CheckBox cb = new CheckBox();
                cb.Tag = cpElement.tag;
                cb.HorizontalAlignment = HorizontalAlignment.Left;
                cb.VerticalAlignment = VerticalAlignment.Center;
                cb.Background = Brushes.White;
                // Checked and Unchecked share one handler, which reads IsChecked to tell the two
                // apart.
                cb.Checked += new RoutedEventHandler(checkBox_CheckedChanged);
                cb.Unchecked += new RoutedEventHandler(checkBox_CheckedChanged);

                cpElement.control = cb;

                // A true edit flag starts the checkbox disabled; UpdateCodeplugControls may enable
                // it again.
                if (cpElement.edit == true)
                {
                    cb.IsEnabled = false;
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        /// <summary>
        /// Shows the help popup for the label under the mouse, found by the label's Tag in the
        /// codeplug dictionary.
        /// </summary>
        private void tbx_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            Element cpElement;

            try
            {
                TextBox tbx = (TextBox)sender;

                // A label whose Tag is null throws on ToString, which ends in the catch and error
                // 1015; an unknown tag simply shows nothing.
                if (codeplug.cpDict.TryGetValue(tbx.Tag.ToString(), out cpElement))
                {
                    // Elements with an empty description open no popup, so the previous help text
                    // is not shown for them.
                    if (cpElement.description != string.Empty)
                    {
                        configHelpPopup.Width = 400;
                        configHelpText.Text = cpElement.description;
                        configHelpPopup.IsOpen = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        /// <summary>
        /// Closes the shared help popup whenever the mouse leaves any label, whether or not it was
        /// opened for that label.
        /// </summary>
        private void tbx_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            try
            {
                configHelpPopup.IsOpen = false;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Codeplug treeview handler. Each time you click on an item, the items is verified
        /// to be in the codeplug dictionary. If found the value gets assigned (or updated)
        ///</summary>
        private void comboxBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                ComboBox cbx = (ComboBox)sender;

                Element cpElement;

                // The control's Tag is the dictionary key set in AddComboBox; a missing key is
                // reported to the user and nothing is written.
                if (codeplug.cpDict.TryGetValue(cbx.Tag.ToString(), out cpElement))
                {
                    // The selected index maps to itemValues by position; if SelectedIndex is -1,
                    // the index throws and the catch reports error 1015.
                    cpElement.value[0] = cpElement.itemValues[cbx.SelectedIndex];
                }
                else
                {
                    CustomMessageBox.Show(MainHandler.WPFHandler, "Codeplug field not found: " + cbx.Tag?.ToString(), "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Codeplug treeview handler. Each time you click on an item, the items is verified
        /// to be in the codeplug dictionary. If found the value gets assigned (or updated)
        ///</summary>
        private void numericUpDown_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                NumericUpDown nud = (NumericUpDown)sender;

                Element cpElement;

                if (codeplug.cpDict.TryGetValue(nud.Tag.ToString(), out cpElement))
                {
                    // Only value[0] is updated; the range was already enforced by the control's
                    // own minimum and maximum.
                    cpElement.value[0] = nud.Value;
                }
                else
                {
                    CustomMessageBox.Show(MainHandler.WPFHandler, "Codeplug field not found: " + nud.Tag?.ToString(), "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Codeplug treeview handler. Each time you click on an item, the items is verified
        /// to be in the codeplug dictionary. If found the value gets assigned (or updated)
        ///</summary>
        private void hexUpDown_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                HexUpDown hud = (HexUpDown)sender;

                Element cpElement;

                if (codeplug.cpDict.TryGetValue(hud.Tag.ToString(), out cpElement))
                {
                    // The hexadecimal control's Value is stored into value[0] the same way as the
                    // numeric control's.
                    cpElement.value[0] = hud.Value;
                }
                else
                {
                    CustomMessageBox.Show(MainHandler.WPFHandler, "Codeplug field not found: " + hud.Tag?.ToString(), "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        ///<summary>
        /// Codeplug treeview handler. Each time you click on an item, the items is verified
        /// to be in the codeplug dictionary. If found the value gets assigned (or updated)
        ///</summary>
        private void checkBox_CheckedChanged(object sender, EventArgs e)
        {
            try
            {
                CheckBox cb = (CheckBox)sender;

                Element cpElement;

                if (codeplug.cpDict.TryGetValue(cb.Tag.ToString(), out cpElement))
                {
                    // dialog, when it has exactly three entries, holds a severity ("Warning" or
                    // "Error"), a trigger ("Checked" or "Unchecked") and the message text; any
                    // other severity shows nothing.
                    if (cpElement.dialog != null && cpElement.dialog.Length == 3)
                    {
                        // While apsInfo.cpRead is true these pop-ups are skipped, so they appear
                        // only when cpRead is false, not while the controls are being filled from
                        // device data.
                        if (!apsInfo.cpRead &&
                            ((cpElement.dialog[1] == "Checked" && cb.IsChecked == true) ||
                            (cpElement.dialog[1] == "Unchecked" && cb.IsChecked == false)))
                        {
                            if (cpElement.dialog[0] == "Warning")
                            {
                                CustomMessageBox.Show(MainHandler.WPFHandler, cpElement.dialog[2], "APS", MessageBoxButton.OK, MessageBoxImage.Warning);
                            }
                            else if (cpElement.dialog[0] == "Error")
                            {
                                CustomMessageBox.Show(MainHandler.WPFHandler, cpElement.dialog[2], "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                        }
                    }
                    // The two suppress options warn each other: checking either one while the
                    // other's checkbox is already checked shows the same warning, with the key
                    // built from the element's product byte in decimal.
                    if (!apsInfo.cpRead && cpElement.label == "Suppress Tones and Voice Prompts" && cb.IsChecked == true)
                    {
                        if (codeplug.cpDict.TryGetValue("SUPPRESS_LEDS_" + cpElement.product.ToString(), out Element element) && ((CheckBox)element.control).IsChecked == true)
                        {
                            CustomMessageBox.Show(MainHandler.WPFHandler, "Enabling both “Suppress Tones and Voice Prompts” and “Suppress Indicator LEDs (Dark Mode)” features at the same time may result in undesirable behavior. Both visual and audio status indications will be turned off, making it difficult for user to operate the accessory.", "APS", MessageBoxButton.OK, MessageBoxImage.Warning);
                        }
                    }
                    if (!apsInfo.cpRead && cpElement.label == "Suppress Indicator LEDs (Dark Mode)" && cb.IsChecked == true)
                    {
                        if (codeplug.cpDict.TryGetValue("SUPPRESS_TONES_" + cpElement.product.ToString(), out Element element) && ((CheckBox)element.control).IsChecked == true)
                        {
                            CustomMessageBox.Show(MainHandler.WPFHandler, "Enabling both “Suppress Tones and Voice Prompts” and “Suppress Indicator LEDs (Dark Mode)” features at the same time may result in undesirable behavior. Both visual and audio status indications will be turned off, making it difficult for user to operate the accessory.", "APS", MessageBoxButton.OK, MessageBoxImage.Warning);
                        }
                    }
                    // The delay combo follows this checkbox on the two MTP product types, matching
                    // the rule UpdateCodeplugControls applies when it fills the controls.
                    if (!apsInfo.cpRead && cpElement.label == "Suppress Talk Permit Tone Feedback")
                    {
                        if (apsInfo.product == (byte)ProductType.APS_MTP_850 || apsInfo.product == (byte)ProductType.APS_MTP_3000)
                        {
                            // This key is built from apsInfo.product rather than
                            // cpElement.product; the two agree for shown elements because
                            // UpdateCodeplugControls filters on that match.
                            if (codeplug.cpDict.TryGetValue("TALK_PERMIT_TONE_DELAY_TIME_" + apsInfo.product.ToString(), out Element talkPermitToneDelay))
                            {
                                if (cb.IsChecked == true)
                                {
                                    ((ComboBox)talkPermitToneDelay.control).IsEnabled = true;
                                }
                                else
                                {
                                    ((ComboBox)talkPermitToneDelay.control).IsEnabled = false;
                                }
                            }
                        }
                    }
                    // The checkbox is stored as 1 or 0; a null IsChecked is stored as 0 because
                    // only true counts as checked.
                    if (cb.IsChecked == true)
                    {
                        cpElement.value[0] = 1;
                    }
                    else
                    {
                        cpElement.value[0] = 0;
                    }
                }
                else
                {
                    CustomMessageBox.Show(MainHandler.WPFHandler, "Codeplug field not found: " + cb.Tag?.ToString(), "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }

        /// <summary>
        /// Walks up the visual tree from startObject, testing startObject itself first, and returns
        /// the first object that is an instance of type; if the root is passed without a match the
        /// result is null, and on an exception startObject is returned.
        /// </summary>
        public static DependencyObject GetDependencyObjectFromVisualTree(DependencyObject startObject, Type type)
        {
            try
            {
                //Walk the visual tree to get the parent(ItemsControl)
                //of this control
                DependencyObject parent = startObject;
                while (parent != null)
                {
                    if (type.IsInstanceOfType(parent))
                    {
                        break;
                    }
                    else
                    {
                        // Only visual parents are followed, so an element linked to its container
                        // only logically is not found.
                        parent = VisualTreeHelper.GetParent(parent);
                    }
                }
                return parent;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                return startObject;
            }
        }

        /// <summary>
        /// Decrypt the passed in document.
        /// </summary>
        /// <param name="Doc">XML document to be decrypted.</param>
        /// <param name="Alg"> Symmetric algoriithm that will be used as part of decryption.</param>
        public static void Decrypt(XmlDocument Doc, SymmetricAlgorithm Alg)
        {
            // The argument checks throw inside this try, so a null argument is also reported
            // through the message box and not passed on to the caller.
            try
            {
                // Check the arguments.
                if (Doc == null)
                    throw new ArgumentNullException("Doc");
                if (Alg == null)
                    throw new ArgumentNullException("Alg");

                // Find the EncryptedData element in the XmlDocument.
                XmlElement encryptedElement = Doc.GetElementsByTagName("EncryptedData")[0] as XmlElement;

                // If the EncryptedData element was not found, throw an exception.
                if (encryptedElement == null)
                {
                    // GetElementsByTagName returns an empty list when no element has that name, so
                    // the [0] lookup yields null and this exception is raised instead.
                    throw new XmlException("The EncryptedData element was not found.");
                }

                // Create an EncryptedData object and populate it.
                EncryptedData edElement = new EncryptedData();
                // Only the first EncryptedData element is decrypted; any further ones in the
                // document are left as they are.
                edElement.LoadXml(encryptedElement);

                // Create a new EncryptedXml object.
                EncryptedXml exml = new EncryptedXml();

                // Decrypt the element using the symmetric key.
                byte[] rgbOutput = exml.DecryptData(edElement, Alg);

                // Replace the encryptedData element with the plaintext XML element.
                exml.ReplaceData(encryptedElement, rgbOutput);
            }
            catch (Exception ex)
            {
                // Failures are shown in a message box and not rethrown, so callers get no
                // exception and cannot tell from the return whether Doc was changed.
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }

        private void HelpCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Help is passed to the shared Commands handlers; HelpCommandCanExecute below uses
            // their no-checking variant.
            Commands.HelpCmdExecute(sender, e);
        }

        private void HelpCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            Commands.NoCheckingCanExecute(sender, e);
        }

        private void CloseCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                // Closing goes through closeMain, the same path the toolbar close button uses.
                closeMain();
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + System.Environment.NewLine + System.Environment.NewLine + "Stack Trace:" + System.Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, (Action)delegate ()
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                });
            }
        }
        private void CloseCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Close is blocked while an upgrade or a log retrieval is running, and allowed at all
            // other times.
            if (Upgrade.getOverallUpgradeStatus() || RetrieveLog.getRetrieveLogStatus())
            {
                e.CanExecute = false;
            }
            else
            { e.CanExecute = true; }


        }

        private void menWrite_Click(object sender, RoutedEventArgs e)
        {
            // The menu item and the toolbar button both run the same writeMain, so both entry
            // points behave identically.
            writeMain();
        }

        private void tbWriteBtn_Click(object sender, RoutedEventArgs e)
        {
            writeMain();
        }

        private void tbCloseBtn_Click(object sender, RoutedEventArgs e)
        {
            closeMain();
        }

        private void tbConfigurationBtn_Click(object sender, RoutedEventArgs e)
        {
            // Both the toolbar button and the menu item open the configuration through
            // configurationMain.
            configurationMain();
        }

        private void menConfiguration_Click(object sender, RoutedEventArgs e)
        {
            configurationMain();
        }

    }

}
