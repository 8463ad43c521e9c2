using System;
using System.Collections.Generic;
using System.Linq;
using OneOf;
using SiMon_Common.Interfaces.Services;
namespace SiMon_Common.Utility;

/// <summary>
/// Allows getting random values based on type
/// </summary>
public class RandomGeneratorService : IRandomGeneratorService
{
	/// <summary>
	/// One generator serves every method, so a seed repeats the whole sequence. GetIdentifier and
	/// GetGuid use Guid.NewGuid instead and never repeat.
	/// </summary>
	private Random _Random = new Random();

	public RandomGeneratorService()
	{ }

	public RandomGeneratorService(int seed)
	{
		UpdateSeed(seed);
	}

	/// <summary>
	/// Provides the ability to override the seed of a random value
	/// </summary>
	/// <param name="seed"></param>
	public void UpdateSeed(int seed)
	{
		// Replacing the generator restarts the sequence from the seed. Earlier draws are not
		// repeated unless the same seed is set again.
		_Random = new Random(seed);
	}

	/// <summary>
	/// Provides access to the random generator
	/// </summary>
	/// <returns></returns>
	public Random GetRandom() => _Random;

	/// <summary>
	/// Each value is the SHA-1 hex digest of GetBytes.
	/// </summary>
	public RandomGenerator<string> Sha1Generator => new(() => Convert.ToHexString(System.Security.Cryptography.SHA1.HashData(GetBytes())));

	/// <summary>
	/// Returns a value between 0 and 255
	/// </summary>
	/// <returns></returns>
	public byte GetByte()
	{
		var bytes = new byte[1];
		_Random.NextBytes(bytes);
		return bytes[0];
	}

	/// <summary>
	/// Gets bytes
	/// </summary>
	/// <returns></returns>
	public byte[] GetBytes()
	{
		// Length is 25 to 255, because the upper bound of Next is exclusive.
		byte[] bytes = new byte[_Random.Next(25, 256)];
		_Random.NextBytes(bytes);
		return bytes;
	}

	/// <summary>
	/// Get a either true or false
	/// </summary>
	/// <returns></returns>
	public bool GetBool()
	{
		return GetBoolInt() == 1;
	}


	/// <summary>
	/// Get a either 1 or 0
	/// </summary>
	/// <returns></returns>
	public int GetBoolInt()
	{
		// The upper bound is exclusive, so only 0 or 1 can come back.
		return _Random.Next(0, 2);
	}

	/// <summary>
	/// Returns a value between 0 and 10000
	/// </summary>
	/// <returns></returns>
	public int GetInt()
	{
		// 10001 is used so that 10000 itself can be returned.
		return _Random.Next(0, 10001);
	}

	/// <summary>
	/// Returns a range between the given min and max value
	/// </summary>
	/// <param name="min"></param>
	/// <param name="max"></param>
	/// <returns></returns>
	public int GetInt(int min, int max)
	{
		// max is exclusive: GetInt(0, 10) never gives 10, min equal to max gives min, and min
		// greater than max throws.
		return _Random.Next(min, max);
	}

	/// <summary>
	/// Returns a value between 0 and 10000
	/// </summary>
	/// <returns></returns>
	public long GetLong()
	{
		return _Random.NextInt64(0, 10001);
	}

	/// <summary>
	/// Gets a either 1 or 0 as a long
	/// </summary>
	/// <returns></returns>
	public long GetBoolLong()
	{
		return GetBoolInt();
	}

	/// <summary>
	/// Returns a value between -10000 and 10000
	/// </summary>
	/// <returns></returns>
	public double GetDouble()
	{
		// GetSign gives 0 a third of the time, so about a third of the results are exactly 0.
		// Other results have a magnitude below 10000.
		return GetSign() * _Random.NextDouble() * 10000;
	}

	private static readonly long _MinTicks = new DateTime(1950, 1, 1, 0, 0, 0, DateTimeKind.Unspecified).Ticks;
	private static readonly long _MaxTicks = new DateTime(2150, 1, 1, 0, 0, 0, DateTimeKind.Unspecified).Ticks;
	/// <summary>
	/// The midpoint splits the range into two equal tick spans for the lower and upper helpers.
	/// </summary>
	private static readonly long _MediumTicks = (long) Math.Round((_MaxTicks - _MinTicks) / 2d + _MinTicks);

	/// <summary>
	/// Creates a random datetime value between the range 1950/1/1 and 2150/1/1
	/// </summary>
	/// <returns></returns>
	public DateTime GetDateTime()
	{
		// The upper bound is exclusive, so _MaxTicks itself is never produced.
		return new DateTime(_Random.NextInt64(_MinTicks, _MaxTicks), DateTimeKind.Unspecified);
	}

	/// <summary>
	/// Gets a lower range date (up to median of min/max)
	/// </summary>
	/// <returns></returns>
	public DateTime GetLowerRangeDateTime()
	{
		// _MediumTicks is exclusive here but inclusive in GetUpperRangeDateTime, so the two halves
		// never overlap.
		return new DateTime(_Random.NextInt64(_MinTicks, _MediumTicks), DateTimeKind.Unspecified);
	}

	/// <summary>
	/// Gets an upper range date (from median+min to max)
	/// </summary>
	/// <returns></returns>
	public DateTime GetUpperRangeDateTime()
	{
		return new DateTime(_Random.NextInt64(_MediumTicks, _MaxTicks), DateTimeKind.Unspecified);
	}

	/// <summary>
	/// Gets a value between -1,0,1 (for negative/positive values)
	/// </summary>
	/// <returns></returns>
	public int GetSign()
	{
		// Three outcomes, -1, 0 and 1, each with equal chance.
		return _Random.Next(-1, 2);
	}

	/// <summary>
	/// Gets a random string value
	/// </summary>
	/// <returns></returns>
	public string GetIdentifier()
	{
		// The first 8 hex characters of the default GUID format, the part before the first hyphen.
		return Guid.NewGuid()
				   .ToString()
				   .Substring(0, 8);
	}

	/// <summary>
	/// Gets a random guid
	/// </summary>
	/// <returns></returns>
	public Guid GetGuid()
	{
		return Guid.NewGuid();
	}

	/// <summary>
	/// Gets a random value from the given enum type
	/// </summary>
	/// <param name="enumType"></param>
	/// <returns></returns>
	public object GetEnumValue(Type enumType)
	{
		if (!enumType.IsEnum)
			throw new InvalidOperationException("Type is not a enum type");

		var enumValues = Enum.GetValues(enumType);
		int enumLength = enumValues.Length;
		// An enum with no members gives Next(0, 0) = 0, and GetValue(0) then throws.
		int randomIndex = _Random.Next(0, enumLength);
		return enumValues.GetValue(randomIndex);
	}

	/// <summary>
	/// Gets a random value from the given enum type
	/// </summary>
	/// <typeparam name="T"></typeparam>
	/// <returns></returns>
	public T GetEnumValue<T>()
		where T : struct, Enum
	{
		Type enumType = typeof(T);
		if (!enumType.IsEnum)
			throw new InvalidOperationException("Type is not a enum type");

		var enumValues = Enum.GetValues(enumType)
							 .OfType<T>()
							 .ToArray();

		int enumLength = enumValues.Length;
		int randomIndex = _Random.Next(0, enumLength);
		return enumValues[randomIndex];
	}

	/// <summary>
	/// Gets a randomised ipv4 address (i.e. 4 * 8 bits
	/// e.g. 253.138.213.0
	/// </summary>
	/// <returns></returns>
	public string GetIPv4()
	{
		var values = Enumerable.Range(0, 4)
							   .Select(x => GetByte().ToString());

		//Produces format e.g. 191.240.120.111
		return string.Join('.', values);
	}

	/// <summary>
	/// A randomised subnet mask (i.e. 32 bits from 0-32
	/// i.e. 255.255.255.0
	/// </summary>
	/// <returns></returns>
	public string GetIPv4SubnetMask()
	{
		// Prefix length 0 to 32 inclusive, e.g. 20 gives 255.255.240.0.
		int mask = GetInt(0, 33);
		var maskBytes = GetIPv4SubnetMaskBytes(mask);
		return string.Join(".", maskBytes);
	}

	/// <summary>
	/// Gets a port value between all possibilities
	/// i.e. between 0 and 2^16 - 1
	/// </summary>
	/// <returns></returns>
	public int GetPort()
	{
		// Using 2^16 as the exclusive bound gives ports 0 to 65535.
		return GetInt(0, (int)Math.Pow(2, 16));
	}

	private static IEnumerable<byte> GetIPv4SubnetMaskBytes(int mask)
	{
		int bytesReturned = 0;
		// Each whole 8 bits of the prefix gives one 255 octet.
		while (mask >= 8)
		{
			yield return 255;
			bytesReturned++;
			mask -= 8;
		}

		// Skipped only when the prefix is 32. Otherwise the leftover bits fill an octet from the
		// top, e.g. 3 gives 128 + 64 + 32 = 224, and 0 gives 0.
		if (bytesReturned < 4)
		{
			yield return (byte) Enumerable.Range(0, 8)
										  .Reverse()
										  .Take(mask)
										  .Select(x => Math.Pow(2, x))
										  .Sum();
			bytesReturned++;
		}

		// Pads with zeros so exactly four octets come out.
		for (int i = 0; i < 4 - bytesReturned; i++)
		{
			yield return 0;
		}
	}

	/// <summary>
	/// Gets either the value or returns a new__ item
	/// </summary>
	/// <typeparam name="T"></typeparam>
	/// <param name="value1"></param>
	/// <param name="value2"></param>
	/// <param name="chanceForValue1"></param>
	/// <returns></returns>
	public T GetEitherOr<T>(T value1, T value2, double chanceForValue1 = 0.5)
	{
		// NextDouble is in [0, 1), so a chance of 1 or more always picks value1 and a negative
		// chance never does.
		double percentage = _Random.NextDouble();
		if (percentage <= chanceForValue1)
			return value1;
		return value2;
	}

	/// <summary>
	/// Gets either the value or returns a new item
	/// </summary>
	/// <typeparam name="T"></typeparam>
	/// <param name="value1"></param>
	/// <param name="value2Generator"></param>
	/// <param name="chanceForValue1"></param>
	/// <returns></returns>
	public T GetEitherOr<T>(T value1, Func<T> value2Generator, double chanceForValue1 = 0.5)
	{
		// Only the chosen side is produced, so the generator runs only when value1 loses.
		double percentage = _Random.NextDouble();
		if (percentage <= chanceForValue1)
			return value1;
		return value2Generator.Invoke();
	}

	/// <summary>
	/// Gets either the value or returns a new item
	/// </summary>
	/// <typeparam name="T"></typeparam>
	/// <param name="value1Generator"></param>
	/// <param name="value2"></param>
	/// <param name="chanceForValue1"></param>
	/// <returns></returns>
	public T GetEitherOr<T>(Func<T> value1Generator, T value2, double chanceForValue1 = 0.5)
	{
		double percentage = _Random.NextDouble();
		if (percentage <= chanceForValue1)
			return value1Generator.Invoke();
		return value2;
	}

	/// <summary>
	/// Gets either the value or returns a new item
	/// </summary>
	/// <typeparam name="T"></typeparam>
	/// <param name="value1Generator"></param>
	/// <param name="value2Generator"></param>
	/// <param name="chanceForValue1"></param>
	/// <returns></returns>
	public T GetEitherOr<T>(Func<T> value1Generator, Func<T> value2Generator, double chanceForValue1 = 0.5)
	{
		double percentage = _Random.NextDouble();
		if (percentage <= chanceForValue1)
			return value1Generator.Invoke();
		return value2Generator.Invoke();
	}

	/// <summary>
	/// Selects one from a List of values
	/// </summary>
	/// <typeparam name="T"></typeparam>
	/// <param name="values"></param>
	/// <returns></returns>
	public T GetOne<T>(params T[] values)
	{
		// An empty array gives index 0, and the list lookup then throws.
		var valueList = values.ToList();
		int index = GetInt(0, valueList.Count);
		return valueList[index];
	}

	/// <summary>
	/// Selects     one from a list of values or value generators
	/// </summary>
	/// <typeparam name="TFactory"></typeparam>
	/// <typeparam name="TValue"></typeparam>
	/// <param name="values"></param>
	/// <returns></returns>
	public TValue GetOne<TFactory, TValue>(params TFactory[] values)
		where TFactory : ValueOrValueFactory<TValue>
	{
		var valueList = values.ToList();

		int index = GetInt(0, valueList.Count);
		var value = valueList[index];
		// Stored values are returned as they are, and a factory is invoked only when its entry is
		// picked.
		return value.Match(x => x,
		                   x => x.Invoke());
	}
}
