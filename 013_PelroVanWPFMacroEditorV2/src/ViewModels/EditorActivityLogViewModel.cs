/*
 * Shows the activity log service's collection view and offers two commands: one clears the log
 * through the service, the other exports it as CSV. Export asks for a path with a WinForms save
 * dialog, then writes a header and one row per clsDateString item, in the view's current order.
 * Any exception during the dialog or the write is shown in an error message box instead of being
 * thrown.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using SiMon_Common;
using OneOf.Types;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Windows.Forms;
using SiMon_Classes;
using SaveFileDialog = System.Windows.Forms.SaveFileDialog;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public partial class EditorActivityLogViewModel : ObservableObject, IEditorActivityLogViewModel
    {
        private readonly IEditorActivityLogService _EditorActivityLogService;

        public EditorActivityLogViewModel(IEditorActivityLogService editorActivityLogService)
        {
            _EditorActivityLogService = editorActivityLogService;
            // The view object is shared with the service, so any sorting or filtering set there
            // applies both to the display and to the export.
            Activities = editorActivityLogService.Activities;
        }

        public ICollectionView Activities { get; }


        [RelayCommand]
        private void ClearActivities()
        {
            _EditorActivityLogService.ClearActivities();
        }

        [RelayCommand]
        private void SaveActivitiesToFile()
        {
            try
            {
                using (var sfd = new SaveFileDialog())
                {
                    sfd.Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*";
                    sfd.Title = "Save CSV File";
                    sfd.FileName = "Activities.csv";

                    // Cancelling the dialog writes nothing.
                    if (sfd.ShowDialog() == DialogResult.OK)
                    {
                        // StreamWriter creates the file or overwrites an existing one.
                        using (var sw = new StreamWriter(sfd.FileName))
                        {
                            sw.WriteLine("Date,Text");

                            foreach (var item in Activities)
                            {
                                // Items of any other type are skipped without a row.
                                if (item is not clsDateString activity) continue;

                                // The timestamp uses a 24-hour clock; the text is written as is,
                                // with no quoting.
                                sw.WriteLine($"{activity.Timestamp:yyyy-MM-dd HH:mm:ss},{activity.StringValue}");
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Errors from the dialog, the file or the writes all end here, so the command
                // itself never throws.
                System.Windows.Forms.MessageBox.Show(ex.Message, "Save CSV File", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
    }
}
