/*
 * Asynchronous close-request handler taking plain EventArgs; returns an awaitable Task.
 */
using System;
using System.Threading.Tasks;

namespace RenreNo.WPF.Models
{
    public delegate Task WantsToClose(object sender, EventArgs e);
}
