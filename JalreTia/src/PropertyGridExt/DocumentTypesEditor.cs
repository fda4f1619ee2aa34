/*
 * Lets a property grid show a drop-down of checkboxes for choosing document types, and keeps the
 * choice as one semicolon-terminated string. EditValue picks the item list from the ServerType of
 * the ServerSectionConfig being edited, and falls back to the current server's DocumentTypes when
 * no case matches. It checks the items already named in the stored string, shows the list through
 * the Windows Forms editor service, and rebuilds the string from the checked items when the list
 * closes. GetEditStyle returns DropDown whenever a context is given, which is what makes the grid
 * offer a drop-down arrow and call EditValue.
 */
using System;
using System.ComponentModel.Design.Serialization;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using JalreTia.PropertyGridExt;
using System.Drawing.Design;
using System.ComponentModel;
using JalreTia;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Custom editor that provides check drop down list box to choose document types.
    /// </summary>
    public class DocumentTypesEditor : UITypeEditor
    {
        /// <summary>
        /// Every fixed item text goes through this wrapper around
        /// GlobalData.TranslateManager.Localize. The default branch calls Localize directly. Either
        /// way, list texts come out in the same translated form that the stored value is matched
        /// against.
        /// </summary>
        private string LocaleString(string stringToLocalize)
        {
            return GlobalData.TranslateManager.Localize(stringToLocalize);
        }

        /// <summary>
        /// The value is a list of localized item texts, each followed by ";", such as
        /// "Purchase;Sale;". An empty value means every item is selected. Stored texts depend on
        /// the current language, because matching compares translated text.
        /// </summary>
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            // Without a context there is no instance to read ServerType from, and without a
            // provider there is no editor service. In either case the incoming value passes
            // through to the base call unchanged.
            if ((context != null) && (provider != null))
            {
                // This service shows the ListView as a drop-down under the grid row and closes it
                // again when the user is done.
                IWindowsFormsEditorService edSvc = (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
                // A ListView in List view with CheckBoxes turned on works as a checked list box.
                // Only its height is fixed, at 200.
                ListView control = new ListView();
                control.CheckBoxes = true;
                control.MultiSelect = true;
                control.Scrollable = true;
                control.Height = 200;
                control.View = System.Windows.Forms.View.List;
                // This collects the result after the drop-down closes. It starts empty, so if
                // nothing is checked the new value is "".
                string checkedItems = "";

                // context.Instance must be a ServerSectionConfig. The case labels must match
                // ServerType exactly, or the default branch is used.
                switch (((ServerSectionConfig)context.Instance).ServerType)
                {
                    // The first three 1C versions each add the same fourteen items in the same
                    // order: Purchase through IssuedInvoices. The order matters, because it sets
                    // the order of names in the rebuilt string.
                    case "1C v8.1(1.6) Data Exchange":
                        {
                            control.Items.Add(LocaleString("Purchase"));
                            control.Items.Add(LocaleString("Sale"));
                            control.Items.Add(LocaleString("Waste"));
                            control.Items.Add(LocaleString("StockTaking"));
                            control.Items.Add(LocaleString("Transfer"));
                            control.Items.Add(LocaleString("WriteOff"));
                            control.Items.Add(LocaleString("Refund"));
                            control.Items.Add(LocaleString("RefundToSupplier"));
                            control.Items.Add(LocaleString("CashRegister"));
                            control.Items.Add(LocaleString("POS"));
                            control.Items.Add(LocaleString("Production"));
                            control.Items.Add(LocaleString("CDR"));
                            control.Items.Add(LocaleString("ReceivedInvoices"));
                            control.Items.Add(LocaleString("IssuedInvoices"));
                        } break;
                    case "1C v8.2(2.0) Data Exchange":
                        {
                            control.Items.Add(LocaleString("Purchase"));
                            control.Items.Add(LocaleString("Sale"));
                            control.Items.Add(LocaleString("Waste"));
                            control.Items.Add(LocaleString("StockTaking"));
                            control.Items.Add(LocaleString("Transfer"));
                            control.Items.Add(LocaleString("WriteOff"));
                            control.Items.Add(LocaleString("Refund"));
                            control.Items.Add(LocaleString("RefundToSupplier"));
                            control.Items.Add(LocaleString("CashRegister"));
                            control.Items.Add(LocaleString("POS"));
                            control.Items.Add(LocaleString("Production"));
                            control.Items.Add(LocaleString("CDR"));
                            control.Items.Add(LocaleString("ReceivedInvoices"));
                            control.Items.Add(LocaleString("IssuedInvoices"));
                        } break;
                    case "1C v8.3(3.0) Data Exchange":
                        {
                            control.Items.Add(LocaleString("Purchase"));
                            control.Items.Add(LocaleString("Sale"));
                            control.Items.Add(LocaleString("Waste"));
                            control.Items.Add(LocaleString("StockTaking"));
                            control.Items.Add(LocaleString("Transfer"));
                            control.Items.Add(LocaleString("WriteOff"));
                            control.Items.Add(LocaleString("Refund"));
                            control.Items.Add(LocaleString("RefundToSupplier"));
                            control.Items.Add(LocaleString("CashRegister"));
                            control.Items.Add(LocaleString("POS"));
                            control.Items.Add(LocaleString("Production"));
                            control.Items.Add(LocaleString("CDR"));
                            control.Items.Add(LocaleString("ReceivedInvoices"));
                            control.Items.Add(LocaleString("IssuedInvoices"));
                        } break;
                    // Both Ukraine labels fall into one block, which adds the same fourteen items
                    // as the 1C v8.x cases above.
                    case "1C v8.2(1.2) Data Exchange Ukraine":
                    case "1C v8.2(2.0) Data Exchange Ukraine":
                        {
                            control.Items.Add(LocaleString("Purchase"));
                            control.Items.Add(LocaleString("Sale"));
                            control.Items.Add(LocaleString("Waste"));
                            control.Items.Add(LocaleString("StockTaking"));
                            control.Items.Add(LocaleString("Transfer"));
                            control.Items.Add(LocaleString("WriteOff"));
                            control.Items.Add(LocaleString("Refund"));
                            control.Items.Add(LocaleString("RefundToSupplier"));
                            control.Items.Add(LocaleString("CashRegister"));
                            control.Items.Add(LocaleString("POS"));
                            control.Items.Add(LocaleString("Production"));
                            control.Items.Add(LocaleString("CDR"));
                            control.Items.Add(LocaleString("ReceivedInvoices"));
                            control.Items.Add(LocaleString("IssuedInvoices"));
                        } break;
                    // This variant leaves out POS and CDR.
                    case "1C v8.2(2.0) Data Exchange KZ":
                        {
                            // Twelve items remain here: the fourteen-item list without POS and
                            // CDR. A stored value that names POS or CDR checks nothing for them,
                            // and those names are dropped the next time the list is saved.
                            control.Items.Add(LocaleString("Purchase"));
                            control.Items.Add(LocaleString("Sale"));
                            control.Items.Add(LocaleString("Waste"));
                            control.Items.Add(LocaleString("StockTaking"));
                            control.Items.Add(LocaleString("Transfer"));
                            control.Items.Add(LocaleString("WriteOff"));
                            control.Items.Add(LocaleString("Refund"));
                            control.Items.Add(LocaleString("RefundToSupplier"));
                            control.Items.Add(LocaleString("CashRegister"));
                            control.Items.Add(LocaleString("Production"));
                            control.Items.Add(LocaleString("ReceivedInvoices"));
                            control.Items.Add(LocaleString("IssuedInvoices"));
                        } break;
                    // This variant leaves out CDR and both invoice types.
                    case "1C v7.7 Data Exchange":
                        {
                            control.Items.Add(LocaleString("Purchase"));
                            control.Items.Add(LocaleString("Sale"));
                            control.Items.Add(LocaleString("Waste"));
                            control.Items.Add(LocaleString("StockTaking"));
                            control.Items.Add(LocaleString("Transfer"));
                            control.Items.Add(LocaleString("WriteOff"));
                            control.Items.Add(LocaleString("Refund"));
                            control.Items.Add(LocaleString("RefundToSupplier"));
                            control.Items.Add(LocaleString("CashRegister"));
                            control.Items.Add(LocaleString("POS"));
                            control.Items.Add(LocaleString("Production"));
                        } break;
                    case "Import/Export Mago.Net":
                        {
                            // These seven texts share no names with the 1C lists. A value saved
                            // under a 1C server type, such as "Purchase;Sale;", checks none of
                            // them. It is still non-empty, so the every-item rule does not apply
                            // either.
                            control.Items.Add(LocaleString("SaleOrder"));
                            control.Items.Add(LocaleString("DeliveryNote"));
                            control.Items.Add(LocaleString("BillOfLading"));
                            control.Items.Add(LocaleString("InvoiceSales"));
                            control.Items.Add(LocaleString("InvoicePurchases"));
                            control.Items.Add(LocaleString("CustomersSuppliers"));
                            control.Items.Add(LocaleString("InventoryEntries"));
                        } break;
                    // These four server types share one list.
                    case "OpenCart Data Exchange (MSSQL)":
                    case "PrestaShop Data Exchange (MSSQL)":
                    case "Magento Data Exchange (MSSQL)":
                    case "e-RenriLio (MSSQL)":
                        {
                            // Each of these types gets the same five texts. None of them overlap
                            // the document lists above.
                            control.Items.Add(LocaleString("Manufacturers"));
                            control.Items.Add(LocaleString("Categories"));
                            control.Items.Add(LocaleString("Products"));
                            control.Items.Add(LocaleString("PriceGroups"));
                            control.Items.Add(LocaleString("Options"));
                        } break;
                    // Lists the current server's DocumentTypes and skips any whose translation is
                    // empty. With no current server the list stays empty.
                    default:
                        {
                            // The fallback list comes from the global current server, not from
                            // context.Instance. It follows whichever server
                            // GlobalData.ServerManager reports when the drop-down opens.
                            DeviceServer curDeviceServer = GlobalData.ServerManager.GetCurrentServer();

                            if (curDeviceServer != null)
                            {
                                for (int i = 0; i < curDeviceServer.DocumentTypes.Count; i++)
                                {
                                    MIOperation operation = curDeviceServer.DocumentTypes[i];

                                    // Localize runs twice for each operation: once for this test
                                    // and once for the item text. An operation whose translation
                                    // is empty never appears, so it can never be selected or
                                    // stored.
                                    if (!string.IsNullOrEmpty(GlobalData.TranslateManager.Localize(operation.ToString())))
                                    {
                                        control.Items.Add(GlobalData.TranslateManager.Localize(operation.ToString()));
                                    }
                                }
                            }
                        } break;
                }

                // Prefixing ";" gives the first stored item a leading delimiter as well. For
                // "Sale;Refund;" the text becomes ";Sale;Refund;", which contains ";Refund;" but
                // not ";RefundToSupplier;", so partial names never match.
                foreach (ListViewItem item in control.Items)
                {
                    // String.Contains compares ordinally and is case-sensitive. A stored "sale;"
                    // would not check an item whose text is "Sale".
                    if ((";" + value.ToString()).Contains(";" + item.Text + ";"))
                    {
                        item.Checked = true;
                    }

                    // An empty stored value checks every item.
                    if (string.IsNullOrEmpty(value.ToString()))
                    {
                        // This test runs for every item, so an empty value checks the whole list,
                        // whatever the first test found.
                        item.Checked = true;
                    }
                }

                // Blocks until the drop-down closes.
                edSvc.DropDownControl(control);

                // The result is rebuilt in list order, and items with empty text are skipped. If
                // nothing is checked the result is "", and the next edit reads that back as every
                // item checked.
                foreach (ListViewItem item in control.CheckedItems)
                {
                    if (!string.IsNullOrEmpty(item.Text))
                    {
                        // With Sale and Refund checked, the loop gives "Sale;" and then
                        // "Sale;Refund;". The trailing ";" matches the pattern the matching step
                        // above expects.
                        checkedItems = checkedItems + item.Text + ";";
                    }
                }

                // Assigning to value means the base call below receives the new string rather than
                // the one passed in.
                value = checkedItems;
            }

            // The base editor returns the value unchanged, so this returns the new string or the
            // original value.
            return base.EditValue(context, provider, value);
        }

        /// <summary>
        /// Returning DropDown makes the grid call EditValue when the user opens the row. Without a
        /// context it defers to the base editor, whose default style is None.
        /// </summary>
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            if (context != null)
            {
                return UITypeEditorEditStyle.DropDown;
            }

            return base.GetEditStyle(context);
        }
    }
}
