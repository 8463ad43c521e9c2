namespace SiMon_Common.Utility;

/// <summary>
/// Handles writing content on the UI as if it's a human writing
/// </summary>
public static class HumanUIWriter
{
	/// <summary>
	/// Writes characters over a period of time
	/// </summary>
	/// <param name="setter"></param>
	/// <param name="content"></param>
	/// <param name="speed"></param>
	/// <returns></returns>
	public static async Task WriteHumanCharacters(Action<char> setter, string content, HumanTypingSpeed speed = HumanTypingSpeed.Medium)
	{
		// The loop runs on a thread-pool thread, so setter is called away from the caller's
		// thread.
		await Task.Run(async () =>
		{
			for (int i = 0; i < content.Length; i++)
			{
				setter.Invoke(content[i]);
				// The delay also follows the last character, so the task ends one delay after the
				// final setter call.
				await Task.Delay(GetTypingSpeed(speed));
			}
		});
	}

	private static readonly Random _Random = new Random();

	private static int GetTypingSpeed(HumanTypingSpeed speed)
	{
		double percentage = _Random.NextDouble();
		// Each delay is a base plus a random share of a span: Medium with 0.5 gives 50 + 150 = 200
		// ms, range 150 to 249.
		return speed switch
		{
			HumanTypingSpeed.Slow => (int)(150 * percentage) + 250,
			HumanTypingSpeed.Medium => (int)(100 * percentage) + 150,
			HumanTypingSpeed.Fast => (int)(60 * percentage) + 60,
			HumanTypingSpeed.ExtraFast => (int)(20 * percentage) + 30,
			HumanTypingSpeed.AlmostInstant => (int)(15 * percentage) + 10,
			HumanTypingSpeed.HyperDriveSpeed => (int)(10 * percentage) + 5,
			_ => 100
		};
	}
}
