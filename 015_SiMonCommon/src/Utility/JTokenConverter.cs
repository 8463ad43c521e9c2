/*
 * Turns JSON tokens into text and objects into tokens with Newtonsoft.Json, tracing errors instead
 * of throwing them.
 */
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace SiMon_Common.Utility;

public static class JTokenConverter
{
	[return: NotNullIfNotNull(nameof(token))]
	public static string ConvertJToken(JToken token, bool writeIndented = true)
	{
		StringBuilder builder = new StringBuilder();
		// Any exception while writing is traced and not rethrown; the builder keeps whatever was
		// written before the failure, and that partial text is returned.
		try
		{
			using (StringWriter writer = new StringWriter(builder))
				using (JsonTextWriter jsonWriter = new JsonTextWriter(writer))
				{
					jsonWriter.Formatting = writeIndented ? Formatting.Indented : Formatting.None;
					token.WriteTo(jsonWriter);
				}
		}
		catch(Exception ex)
		{
			Trace.TraceError("Error while trying to write item to json: {0}", ex);
		}

		return builder.ToString();
	}

	public static JToken? ConvertToJToken(object? value)
	{
		// A null value returns null without calling FromObject; other values return null if
		// conversion throws.
		return value is null ? null : TryConvertToJToken();

		JToken? TryConvertToJToken()
		{
			try
			{
				return JToken.FromObject(value);
			}
			catch(Exception exception)
			{
				Trace.TraceError("Error while trying to convert object to jtoken: {0}", exception);
				return null;
			}
		}
	}
}
