/*
 * Lets a batch reply entry yield its payload as a list for GetSummary to merge.
 */
using System.Collections.Generic;

namespace CyraTia
{
	public interface IDataSelector<T>
	{
		List<T> GetData();
	}
}
