/*
 * Runs one query through a WBEM client and reduces the answer to a single string: empty when
 * nothing matches, the match count when several instances match, otherwise the first property's
 * value if it is set.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;

namespace QUALAVEX
{
	[StandardModule]
	sealed class ej
	{
		public static string cos(string a, string b, string c, string d, string o, int s = 5989)
		{
			// The client receives the arguments as a, c, d, b, which is not their order in the
			// signature.
			Wbem.WbemClient wbemClient = new Wbem.WbemClient(a, c, d, b);
			hx.dxm(5, 3, string.Format(ob.fvm(99000), a, o, b));
			Wbem.CimInstancePathList val = (Wbem.CimInstancePathList)(object)wbemClient.ExecQuery(ob.fvm(98931), o);
			if (val == null)
			{
				hx.dxm(5, 3, ob.fvm(98934));
				return "";
			}
			hx.dxm(5, 3, string.Format(ob.fvm(98924), val.Count));
			if (val.Count <= 0)
			{
				return "";
			}
			if (val.Count > 1)
			{
				return val.Count.ToString();
			}
			var properties = val[0].Instance.Properties;
			if (properties.Count <= 0)
			{
				hx.dxm(5, 3, string.Format(ob.fvm(98855)));
				return "";
			}
			if (properties[0].IsSet)
			{
				return properties[0].Value;
			}
			hx.dxm(5, 3, string.Format(ob.fvm(98824)));
			return "";
		}
	}
}
