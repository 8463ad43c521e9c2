/*
 * Builds the full macro assembly code from the DevOps cache on demand and shows it to the view,
 * along with whether the compiler flags came from DevOps. The command runs the compile helper on a
 * worker thread, then logs any failure and shows a toast.
 */
namespace RenreNo.WPF.ViewModels.Programming
{
    public partial class FullMacroAssemblyViewModel : DevOpsViewModelCacheBase
    {
        [ObservableProperty] private string _AssemblyCode = "";
        [ObservableProperty] private bool _CompilerFlagsAreDevOpsCompilerFlags;

        public FullMacroAssemblyViewModel(RenreNo.WPF.Models.DevOpsCache cache, RenreNo.WPF.Interfaces.Services.IMessageService messageService, SiMon_Classes.ILogger logger) : base( cache, messageService, logger )
        {
            
        }

        /// <summary>
        /// The toolkit generates an async GenerateAssemblyCodeCommand from this method for the view
        /// to bind.
        /// </summary>
        [RelayCommand]
        private async Task GenerateAssemblyCode()
        {
            //Running in the GUI-thread the Compiler will compile run the same 
            //code twice sometimes freezing the application
            //Running it new separate thread fix the issue

            try
            {
                await Task.Run(() =>
                {
                    var compilerHelper = new RenreNo.WPF.Business.MacroCodeCompileHelper(this._Cache);
                    var result = compilerHelper.GetAllMacroCode();

                    AssemblyCode = result.AssemblyCode;
                    CompilerFlagsAreDevOpsCompilerFlags = result.CompilerFlagsSource == RenreNo.WPF.Enums.CompilerFlagsSource.DevOps;
                });
            }
            catch (Exception ex) {

                // Exceptions thrown inside Task.Run surface at the await and are handled here.
                this._Logger.LogError(ex);
                await this.ShowToast("Failed to generate assembly code, see log-files for details");
            }
        }
    }

}
