/*
 * Sets a localized title on the property grid's file-open dialog.
 */
using System.Windows.Forms.Design;
using System.Windows.Forms;

namespace JalreTia.PropertyGridExt
{
    class SelectFileNameEditor : FileNameEditor
    {
        protected override void InitializeDialog(OpenFileDialog openFileDialog)
        {
            openFileDialog.Title = GlobalData.TranslateManager.Localize("SelectFile");
        }

    }
}
