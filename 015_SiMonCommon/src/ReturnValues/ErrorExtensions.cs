/*
 * Turns a message and an optional exception into the project's error shapes: a single OneOf Error,
 * a one-item list of them, or a one-item ErrorAggregate.
 */
using System;
using System.Collections.Generic;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

public static class ErrorExtensions
{
    public static List<Error<ErrorData>> AsErrorList(this string message, Exception? exception = null)
    {
        // Each call builds a fresh record, so the returned results share no instance.
        return new List<Error<ErrorData>> { new(new ErrorData(message, exception)) };
    }

    public static ErrorAggregate AsErrorAggregate(this string message, Exception? exception = null)
    {
        return new ErrorAggregate { new ErrorData(message, exception) };
    }

    /// <summary>
    /// Exception-first overloads require the message and let an exception start the call chain,
    /// producing the same record as the string-first form.
    /// </summary>
    public static List<Error<ErrorData>> AsErrorList(this Exception exception, string message)
    {
        return new List<Error<ErrorData>> { new(new ErrorData(message, exception)) };
    }

    public static ErrorAggregate AsErrorAggregate(this Exception exception, string message)
    {
        return new ErrorAggregate { new ErrorData(message, exception) };
    }

    public static Error<ErrorData> AsError(this string message, Exception? exception = null)
    {
        return new Error<ErrorData>(new ErrorData(message, exception));
    }

    public static Error<ErrorData> AsError(this Exception exception, string message)
    {
        return new Error<ErrorData>(new ErrorData(message, exception));
    }
}
