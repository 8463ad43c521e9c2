using SiMon_Classes;

namespace SiMon_Common.ReturnValues;

/// <summary>
/// The user's answer when a cached and a package image clash: the image to keep, or add the package
/// image separately, or cancel.
/// </summary>
public class RequestImageSelectionResult
{
    public bool Cancelled { get; set; }

    public bool AddImageSeparately { get; set; }

    public clsBilder? SelectedImage { get; set; }

    public bool ImageWasSelected => SelectedImage != null;
}
