/*
 * Empty class that holds no data yet.
 */
namespace AlroRex.UI
{
    public class IntuneUpdatesSettingsData
    {
    }
}
