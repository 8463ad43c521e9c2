/*
 * Applies a chosen resolution to one conflict and reports the outcome asynchronously.
 */
using SiMon_Common.Packages.Conflicts;

namespace SiMon_Common.Packages.Contracts
{
    public interface IConflictHandler<TConflict>
    {
        Task<ResolutionHandlerResult> Handle(TConflict conflict, ConflictResolution resolution);
    }
}
