/*
 * Process-wide static state shared by ActionClass, App, Positions and PublicClass: the main page,
 * the web view in use, the last position, page addresses and script snippets. Nothing guards these
 * fields, so each reader sees whatever was set last.
 */
using System;
using Legend.GPSConvert;
using Xam.Plugin.WebView.Abstractions;

namespace EVSAVIK
{
    public class DefineClass
    {
        public static MainPage appMainPage;

        public enum DisplayMetricsDensity
        {
            Low = 120,
            Default = 160,
            Medium = 160,
            Tv = 213,
            High = 240,
            D280 = 280,
            Xhigh = 320,
            D360 = 360,
            D400 = 400,
            D420 = 420,
            Xxhigh = 480,
            D560 = 560,
            Xxxhigh = 640,

        }
        /// <summary>
        /// 活动中的WEB
        /// </summary>
        public static FormsWebView ActiveWeb;
        //定位时返回的坐标点
        public static LatLng GPSLatLng;
        /// <summary>
        /// Its default of 0 is below every bucket, so while it holds 0, GetURLIcon adds no suffix.
        /// </summary>
        public static DisplayMetricsDensity DeviceDPI;

        /// <summary>
        /// Seconds between location requests; Positions skips a request while its last fix is newer
        /// than this.
        /// </summary>
        public const int RePositionTimeSec = 600;
        public static LatLng MapPosition;
        #region 服务器网页地址

        public static string HomeURL = "http://203.0.113.10";
        /// <summary>
        /// These addresses are built from HomeURL once, during static initialization, so changing
        /// HomeURL later does not update them.
        /// </summary>
        public static string LoginURL = HomeURL + "/sign.html";
        public static string UpdateURL = "http://localhost:55513/default.html";
        /// <summary>
        /// MinValue until UpdateAppAlert or SetCheckAppVersionTime stamps it.
        /// </summary>
        public static DateTime CheckAppVersionTime = DateTime.MinValue;
        public static string DefaultURL = HomeURL + "/index.html";
        public static string MyUrl = HomeURL + "/my.html";
        public static string ShareURL = HomeURL + "/shareimg.html";
        #endregion
        #region 常用常量定义
        /// <summary>
        /// 设置文件路径和名字
        /// </summary>
        public static string OptionsFile = "Config/Options.xml";
       
        #endregion
        #region 常用变量定义
        public static double MarginTop = 0;
        /// <summary>
        /// 跳转到某个URL时会注入代码，当从页面关闭时要执行的相关代码。
        /// </summary>
        public static string ClosedJS = "";
        ///默认的初始化正在运行时设置的JS代码
        public  static string DefaultWBJS = "//TrigInit();";

        /// <summary>
        /// Script text defining JSCallIOS, which posts its argument to the WebKit view's
        /// invokeAction message handler.
        /// </summary>
        public static string AppInjectJS =
            "function JSCallIOS(sCode) {\r\n" +
            "     \r\n" +
            "        window.webkit.messageHandlers.invokeAction.postMessage(sCode);\r\n" +
            "                }";


        #endregion

             
    }
}
