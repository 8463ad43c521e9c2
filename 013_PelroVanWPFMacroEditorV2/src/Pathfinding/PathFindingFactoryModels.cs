/*
 * Defines the search input (grid, start and goal cells) and a result that holds either a
 * coordinate list or error data.
 */
using OneOf;
using OneOf.Types;
using SiMon_Common.Extensions;
using SiMon_Common.ReturnValues;
namespace PelroVan.WPF.MacroEditorV2.Pathfinding;
public record PathFindingParameter(SearchGrid Grid, Coordinate2D SourceNode, Coordinate2D DestinationNode);

[GenerateOneOf]
public partial class SearchResult : OneOfBase<Success<List<Coordinate2D>>, Error<ErrorData>>;
