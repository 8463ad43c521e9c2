/*
 * Carries a list of menu items. The record keeps the caller's list reference, not a copy.
 */
using SiMon_Common.Models;
using System.Collections.Generic;

namespace SiMon_Common.Messages;

public record UpdateViewModelMenuItemsMessage(List<MenuItemData> MenuItems);
