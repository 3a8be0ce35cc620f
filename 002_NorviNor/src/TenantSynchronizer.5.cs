using Quartz;

namespace NorviNor
{
    public partial class TenantSynchronizer : IJob
    {
    }
}
