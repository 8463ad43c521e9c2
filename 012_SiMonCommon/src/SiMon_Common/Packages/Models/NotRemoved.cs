/*
 * Records an item that could not be removed, together with a text reason.
 */
namespace SiMon_Common.Packages.Models;

public record NotRemoved<T>(T Item, string Reason);
