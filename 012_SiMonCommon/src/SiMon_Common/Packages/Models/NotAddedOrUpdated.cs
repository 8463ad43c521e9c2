/*
 * Records an item that could not be added or updated, together with a text reason.
 */
namespace SiMon_Common.Packages.Models;

public record NotAddedOrUpdated<T>(T Item, string Reason);
