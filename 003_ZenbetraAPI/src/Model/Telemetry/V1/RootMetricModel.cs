namespace Zenbetra.API.Model.Telemetry.V1
{
    /// <summary>
    /// Base of the metric trees posted to /telemetry/v1/metrics (nested at most two levels).
    /// </summary>
    public class RootMetricModel : BaseModel
    {
    }
}
