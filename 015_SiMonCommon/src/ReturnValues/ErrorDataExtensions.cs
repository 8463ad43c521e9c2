/*
 * Wraps error records into OneOf Error values and renders them as text; both ToDialogString
 * overloads write through AddDialogString into a builder, which the aggregate formatter also
 * reuses.
 */
using System;
using System.Text;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

public static class ErrorDataExtensions
{
    public static Error<ErrorData> AsError(this ErrorData data)
    {
        return new Error<ErrorData>(data);
    }

    public static string ToDialogString(this Error<ErrorData> error, bool fullException = true)
    {
        return ToDialogString(error.Value, fullException);
    }

    public static string ToDialogString(this ErrorData data, bool fullException = true)
    {
        StringBuilder builder = new();
        AddDialogString(builder, data, fullException);
        return builder.ToString();
    }

    /// <summary>
    /// Blank or whitespace-only messages are skipped, and the separator is written only when both
    /// parts exist, so ("Failed", ex) gives "Failed: " plus the exception text, while a record with
    /// neither part writes nothing.
    /// </summary>
    public static StringBuilder AddDialogString(this StringBuilder builder, ErrorData data, bool fullException = true)
    {
        string? message = data.Message;
        Exception? exception = data.Exception;
        bool hasMessage = !string.IsNullOrWhiteSpace(message);
        bool hasException = exception != null;

        if ( hasMessage ) {
            builder.Append(data.Message);
        }

        if ( hasMessage && hasException ) {
            builder.Append(": ");
        }

        if ( hasException ) {
            // Full mode uses the exception's ToString, which includes its type and stack trace;
            // otherwise only its Message is written.
            if ( fullException ) {
                builder.Append(exception!.ToString());
            }
            else {
                builder.Append(exception!.Message);
            }
        }

        return builder;
    }
}
