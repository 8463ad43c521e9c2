/*
 * Adds toast state that views can bind to directly, through ToastMessage and IsToastVisible. Its
 * ShowToast(string) hides the inherited one that goes through the message service, but base-class
 * code such as GetDirectoryPathInput still calls the inherited version.
 */
using System.Windows;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Constants;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.ViewModels;

public class WindowViewModelBase : DevOpsViewModelCacheBase
{
    private bool _IsToastVisible;
    private string _ToastMessage = "";

    public WindowViewModelBase(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
    {
    }

    public bool IsToastVisible
    {
        get => _IsToastVisible;
        set => SetProperty(ref _IsToastVisible, value);
    }

    public string ToastMessage
    {
        get => _ToastMessage;
        set => SetProperty(ref _ToastMessage, value);
    }

    protected async Task ShowToastAsync(string msg)
    {
        // Resolves to the local void ShowToast, not the inherited one.
        ShowToast(msg);
        await Task.CompletedTask;
    }

    protected void ShowToast(string msg)
    {
        // SetProperty only notifies on a change, so resetting to false first lets an already
        // visible toast trigger again.
        IsToastVisible = false;
        ToastMessage = msg;
        IsToastVisible = true;
    }
}
