/*
 * Calls a method by name with text arguments; JSCallApp uses it to run script requests. Only
 * methods declared on the object's own type are found. Every non-string parameter receives a
 * double, so methods called this way take string and double parameters.
 */
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace EVSAVIK
{
	public class StringToObject
	{
		public static object RunMethod(object Obj, string MethodName, List<object> Args)
		{
			if (Obj == null || string.IsNullOrEmpty(MethodName)) return null;
            MethodInfo M = Obj.GetType().GetTypeInfo().GetDeclaredMethod(MethodName);

			if (M == null) return null;
            ParameterInfo[] Paras = M.GetParameters();
		
			// Missing trailing arguments take the parameter's default: ShowPage(Title,/a.html)
			// gets 0 for HasleftImage. This adds to the caller's list. Arguments beyond the
			// parameter count are ignored by the next loop.
			for (int i = Args.Count; i < Paras.Length; i++)
			{
				if (Paras[i].ParameterType == typeof(double)) {
					Args.Add((double)Paras[i].DefaultValue );
				} 
				else
				Args.Add(Paras[i].DefaultValue);
			}
			IList<object> Argsobjects = new List<object>();
			for (int i = 0; i < Paras.Length; i++)
			{
				if (Paras[i].ParameterType == typeof(string))
				{
					Argsobjects.Add(Args[i]);
				}
				else
				{
                    // Text that does not parse, such as "abc", becomes 0.0, and a null argument
                    // becomes the int 0.
                    if (Args[i] != null)
					{
						double a = 0;
						double.TryParse(Args[i].ToString(), out a);
						Argsobjects.Add(a);
					}
					else
					{
						Argsobjects.Add(0);
					}
				}	
			}
			if (Paras.Length == 0) return M.Invoke(Obj, null);
			else
			return M.Invoke(Obj, Argsobjects.ToArray());
		}
	}
}
