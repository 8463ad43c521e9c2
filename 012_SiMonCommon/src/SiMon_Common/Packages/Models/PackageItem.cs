/*
 * Pairs an exported item with the options it is exported with.
 */
namespace SiMon_Common.Packages.Models;


public record PackageItem<T>(T Item, ExportItemOptions Options);
