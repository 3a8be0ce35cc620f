/*
 * Gathers deserialized batch responses and flattens each one's GetData result into one list, in
 * response order; an empty collection yields an empty list.
 */
using System.Collections.Generic;

namespace TordeNia.Intune;
public class GraphBatchResponseCollection<TInput, TOuput>
    where TInput : IDataSelector<TOuput>
{
    public List<TInput> responses { get; set; } = new();

    public List<TOuput> GetSummary()
    {
        var result = new List<TOuput>();

        foreach (var response in responses)
            result.AddRange(response.GetData());

        return result;
    }
}
