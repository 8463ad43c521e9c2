// Namespaces the files of RenreNo.WPF import although none of their types is used (C# needs an
// imported namespace to exist). Each is declared here once, empty.
namespace RenreNo.WPF.Business.Export { }
namespace RenreNo.WPF.Business.Export.Processes { }
namespace RenreNo.WPF.Business.Helpers { }
namespace RenreNo.WPF.Commands { }
namespace RenreNo.WPF.Constants { }
namespace RenreNo.WPF.Converters { }
namespace RenreNo.WPF.Examples { }
namespace RenreNo.WPF.Factories { }
namespace RenreNo.WPF.Messages.DropFiles { }
namespace RenreNo.WPF.Messages.ImportExport { }
namespace RenreNo.WPF.Miscellaneous { }
namespace RenreNo.WPF.Models.FileManagement { }
namespace RenreNo.WPF.Models.Traceable { }
namespace RenreNo.WPF.Settings { }
namespace RenreNo.WPF.Stores { }
namespace RenreNo.WPF.Tasks { }
namespace RenreNo.WPF.Validation { }
namespace RenreNo.WPF.ViewModels.Data { }
namespace RenreNo.WPF.ViewModels.HostViewsViewModels { }
