/*
 * Gives the property grid's folder browser a localized prompt before it opens.
 */
using System.Windows.Forms.Design;
using System.Windows.Forms;

namespace JalreTia.PropertyGridExt
{
    class DirectoryNameEditor : FolderNameEditor
    {
        protected override void InitializeDialog(FolderBrowser folderBrowser)
        {
            folderBrowser.Description = GlobalData.TranslateManager.Localize("SelectFolderLocation");
        }
    }
}
