// Stands for Plugin.Geolocator: the device's position is the WGS-84 point "latitude,longitude" in the
// environment variable EVSAVIK_POSITION; when it is unset there is no fix and GetPositionAsync fails.
using System;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;
using Plugin.Geolocator.Abstractions;

namespace Plugin.Geolocator.Abstractions
{
    public class Position
    {
        public double Latitude { get; set; }
        public double Longitude { get; set; }
    }

    public interface IGeolocator
    {
        double DesiredAccuracy { get; set; }
        Task<Position> GetPositionAsync(TimeSpan? timeout = null, CancellationToken? token = null, bool includeHeading = false);
    }
}

namespace Plugin.Geolocator
{
    public static class CrossGeolocator
    {
        public static IGeolocator Current { get; } = new Locator();

        class Locator : IGeolocator
        {
            public double DesiredAccuracy { get; set; }

            /// <summary>
            /// This stub ignores the timeout, the token and DesiredAccuracy. The real plug-in waits
            /// up to the timeout for the device's fix and honors cancellation.
            /// </summary>
            public Task<Position> GetPositionAsync(TimeSpan? timeout = null, CancellationToken? token = null, bool includeHeading = false)
            {
                string[] p = (Environment.GetEnvironmentVariable("EVSAVIK_POSITION") ?? "").Split(',');
                if (p.Length != 2) return Task.FromException<Position>(new TimeoutException("No position fix"));
                return Task.FromResult(new Position
                {
                    Latitude = double.Parse(p[0], CultureInfo.InvariantCulture),
                    Longitude = double.Parse(p[1], CultureInfo.InvariantCulture)
                });
            }
        }
    }
}
