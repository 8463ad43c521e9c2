namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Interface for a random generator service provider.
    /// </summary>
    public partial interface IRandomGeneratorService
    {
        /// <summary>
        /// Returns the random instance of the service.
        /// </summary>
        /// <returns></returns>
        Random GetRandom();

        /// <summary>
        /// Updates the random seed of the random service.
        /// </summary>
        /// <param name="seed"></param>
        void UpdateSeed(int seed);


        /// <summary>
        /// Generates a random boolean value.
        /// </summary>
        /// <returns></returns>
        bool GetBool();

        /// <summary>
        /// Generates a random integer value either 1 or 0.
        /// </summary>
        /// <returns></returns>
        int GetBoolInt();

        /// <summary>
        /// Generates a random long value either 0 or 1.
        /// </summary>
        /// <returns></returns>
        long GetBoolLong();

        /// <summary>
        /// Generates a random byte value.
        /// </summary>
        /// <returns></returns>
        byte GetByte();

        /// <summary>
        /// Gets a random byte array of 'random' length between 1 and 100.
        /// </summary>
        /// <returns></returns>
        byte[] GetBytes();

        /// <summary>
        /// Gets a random datetime between the given range.
        /// </summary>
        /// <returns></returns>
        DateTime GetDateTime();

        /// <summary>
        /// Gets a random datetime between the given range.
        /// </summary>
        /// <returns></returns>
        DateTime GetLowerRangeDateTime();

        /// <summary>
        /// Gets a random datetime between the given range.
        /// </summary>
        /// <returns></returns>
        DateTime GetUpperRangeDateTime();

        /// <summary>
        /// Gets a random double between double.MinValue/2 up to double.MaxValue/2.
        /// </summary>
        /// <returns></returns>
        double GetDouble();

        /// <summary>
        /// Gets a random value from the given enumeration type.
        /// </summary>
        /// <param name="enumType"></param>
        /// <returns></returns>
        object GetEnumValue(Type enumType);

        /// <summary>
        /// Gets a random value from the given enumeration.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        T GetEnumValue<T>() where T : struct, Enum;

        /// <summary>
        /// Gets a random guid value.
        /// </summary>
        /// <returns></returns>
        Guid GetGuid();

        /// <summary>
        /// Gets a random 'cryptic' name.
        /// </summary>
        /// <returns></returns>
        string GetIdentifier();

        /// <summary>
        /// Generates a random integer value.
        /// </summary>
        /// <returns></returns>
        int GetInt();

        /// <summary>
        /// Generates a random integer value between and including the given borders.
        /// </summary>
        /// <param name="min"></param>
        /// <param name="max"></param>
        /// <returns></returns>
        int GetInt(int min, int max);

        /// <summary>
        /// Generates a random long value.
        /// </summary>
        /// <returns></returns>
        long GetLong();

        /// <summary>
        /// Generates a random integer value either 1 or -1.
        /// </summary>
        /// <returns></returns>
        int GetSign();

        /// <summary>
        /// Gets a random IPv4 string.
        /// </summary>
        /// <returns></returns>
        string GetIPv4();

        /// <summary>
        /// Gets a random IPv4 subnetmask string.
        /// </summary>
        /// <returns></returns>
        string GetIPv4SubnetMask();

        /// <summary>
        /// Gets a random IP server port.
        /// </summary>
        /// <returns></returns>
        int GetPort();

        /// <summary>
        /// Generates one of two final values with the given chance whereever of the two.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="value1"></param>
        /// <param name="value2"></param>
        /// <param name="chanceForValue1"></param>
        /// <returns></returns>
        T GetEitherOr<T>(T value1, T value2, double chanceForValue1 = 0.5);

        /// <summary>
        /// Generates one of two final values with the given chance whereever of the two.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="value1"></param>
        /// <param name="value2Generator"></param>
        /// <param name="chanceForValue1"></param>
        /// <returns></returns>
        T GetEitherOr<T>(T value1, Func<T> value2Generator, double chanceForValue1 = 0.5);

        /// <summary>
        /// Generates one of two final values with the given chance whereever of the two.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="value1Generator"></param>
        /// <param name="value2"></param>
        /// <param name="chanceForValue1"></param>
        /// <returns></returns>
        T GetEitherOr<T>(Func<T> value1Generator, T value2, double chanceForValue1 = 0.5);

        /// <summary>
        /// Generates one of two final values with the given chance whereever of the two.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="value1Generator"></param>
        /// <param name="value2Generator"></param>
        /// <param name="chanceForValue1"></param>
        /// <returns></returns>
        T GetEitherOr<T>(Func<T> value1Generator, Func<T> value2Generator, double chanceForValue1 = 0.5);

        /// <summary>
        /// Gets a random instance from the given values.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="values"></param>
        /// <returns></returns>
        T GetOne<T>(params T[] values);

        /// <summary>
        /// Gets a random instance from the given factories.
        /// </summary>
        /// <typeparam name="TFactory"></typeparam>
        /// <typeparam name="TValue"></typeparam>
        /// <param name="values"></param>
        /// <returns></returns>
        TValue GetOne<TFactory, TValue>(params TFactory[] values)
            where TFactory : ValueOrValueFactory<TValue>;
    }
}
