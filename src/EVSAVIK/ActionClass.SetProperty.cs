using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using Xamarin.Forms;

namespace EVSAVIK
{
    public partial class ActionClass
    {
        /// <summary>
        /// Sets the page's properties named by the keys, in the order they come, from JSON values:
        /// numbers and text convert to the plain types, numbers and true/false to bool. Keys the page
        /// has no writable property for are skipped.
        /// </summary>
        static void SetProperty(Page page, IDictionary<string, object> values)
        {
            foreach (var kv in values)
            {
                PropertyInfo p = page.GetType().GetRuntimeProperty(kv.Key);
                if (p == null || !p.CanWrite || kv.Value == null) continue;
                object v = kv.Value;
                if (PublicClass.IsNotObjecType(p.PropertyType)) v = Convert.ChangeType(v, p.PropertyType, CultureInfo.InvariantCulture);
                else if (p.PropertyType == typeof(bool) && !(v is bool)) v = Convert.ToDouble(v, CultureInfo.InvariantCulture) != 0;
                p.SetValue(page, v);
            }
        }
    }
}
