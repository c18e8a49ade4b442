/*
 * Requests a device location at most once per DefineClass.RePositionTimeSec and stores it, after
 * GPSConvert.TransformFromWGSToGCJ, in DefineClass.MapPosition. The method is async void, so
 * callers such as ActionClass.GetPosition carry on before the fix arrives, and any exception is
 * caught and dropped without a trace.
 */
using System;
using System.Threading.Tasks;
using Plugin.Geolocator;
using Plugin.Geolocator.Abstractions;
using EVSAVIK;
using Legend.GPSConvert;

namespace MIVORO.app_Code
{
    public class Positions
    {
        /// <summary>
        /// Time of the last stored fix; MinValue lets the first call through.
        /// </summary>
        static DateTime PositionTime = DateTime.MinValue;
        public static async void GetCurrentPosition()
        {
            try
            {
                Plugin.Geolocator.Abstractions.IGeolocator locator = CrossGeolocator.Current;

                // Asks for a fix accurate to within 100 metres.
                locator.DesiredAccuracy = 100;

                TimeSpan Timeout = TimeSpan.FromSeconds(1);
                //下面这个是设置了10分钟定位一次，用这个方法就不用长久的开发定位器了
                if (PositionTime.AddSeconds(DefineClass.RePositionTimeSec) > DateTime.Now) return;
                // Waits at most one second, the Timeout above, for a fix.
                var position = await locator.GetPositionAsync(Timeout, null, true);
                if (position == null) return;
                // Conversion, storage and the timestamp update run on a separately started task,
                // after this method has returned to its caller.
                Task tk = new Task(() =>
                  {
                      DefineClass.MapPosition = GPSConvert.TransformFromWGSToGCJ(new LatLng(position.Latitude, position.Longitude));
                      while (position == null)
                      { 
                          DefineClass.MapPosition = GPSConvert.TransformFromWGSToGCJ(new LatLng(position.Latitude, position.Longitude));
                      }
                      position = null;
                      PositionTime = DateTime.Now;
                      return;
                  }
                    );
                tk.Start();
            }
            catch (Exception)
            {
                //定位出现异常
                return;
            }
        }
    }
}
