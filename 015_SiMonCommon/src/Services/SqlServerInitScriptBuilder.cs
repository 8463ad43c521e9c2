/*
 * Builds a T-SQL script that can create a sysadmin login and then creates the configuration,
 * history and data databases if they are missing. The fluent setters only store values.
 * CreateInitScript clears one shared StringBuilder, writes the script through the extension
 * methods below and returns either the text or an error. Each statement is followed by a GO batch
 * separator, and names are written as bracketed identifiers and as escaped literals.
 */
using OneOf;
using OneOf.Types;
using SiMon_Common.Extensions;
using SiMon_Common.ReturnValues;
using System.Text;

namespace SiMon_Common.Services;

public class SqlServerInitScriptBuilder
{
    private const string _MasterTable = "master";

    private const string _DefaultConfigDbName = "simonc";
    private const string _DefaultHistoryDbName = "simonh";
    private const string _DefaultDataDbName = "simond";

    /// <summary>
    /// A blank or whitespace name clears the flag, so the matching default name is used instead.
    /// </summary>
    private bool _CustomConfigDbNameHasBeenSet = false;
    private bool _CustomHistoryDbNameHasBeenSet = false;
    private bool _CustomDataDbNameHasBeenSet = false;

    private string _CustomConfigDbName = string.Empty;
    private string _CustomHistoryDbName = string.Empty;
    private string _CustomDataDbName = string.Empty;

    /// <summary>
    /// Reused across CreateInitScript calls, each of which clears it before writing.
    /// </summary>
    private readonly StringBuilder _Builder = new StringBuilder();

    private string _AdminUsername = "";
    private string _AdminPassword = "";

    public SqlServerInitScriptBuilder SetAdminUser(string username)
    {
        _AdminUsername = username;

        return this;
    }

    public SqlServerInitScriptBuilder SetAdminPassword(string password)
    {
        _AdminPassword = password;

        return this;
    }

    public SqlServerInitScriptBuilder SetConfigDbName(string name)
    {
        _CustomConfigDbName = name;
        _CustomConfigDbNameHasBeenSet = !string.IsNullOrWhiteSpace(name);

        return this;
    }
    public SqlServerInitScriptBuilder SetHistoryDbName(string name)
    {
        _CustomHistoryDbName = name;
        _CustomHistoryDbNameHasBeenSet = !string.IsNullOrWhiteSpace(name);

        return this;
    }
    public SqlServerInitScriptBuilder SetDataDbName(string name)
    {
        _CustomDataDbName = name;
        _CustomDataDbNameHasBeenSet = !string.IsNullOrWhiteSpace(name);

        return this;
    }

    public ScriptBuilderResult CreateInitScript(bool createUser = true)
    {
        var builder = _Builder;
        builder.Clear();

        builder.UseDB(_MasterTable);

        if (createUser)
        {
            var username = _AdminUsername;
            var password = _AdminPassword;

            // Credentials are checked only when createUser is true; a missing one returns an error
            // and no script.
            if (string.IsNullOrWhiteSpace(username))
                return new ErrorData("Set admin username").AsError();

            if (string.IsNullOrWhiteSpace(password))
                return new ErrorData("Set admin password").AsError();

            builder.CreateSystemUser(username, password);
        }

        var configDb = GetConfigDbName();
        var historyDb = GetHistoryDbName();
        var dataDb = GetDataDbName();

        // CreateDatabase ends by switching to the new database, so master is selected again before
        // the next step.
        builder.CreateDatabase(configDb);
        builder.UseDB(_MasterTable);

        // Equals compares ordinally, so a name is created only once: history is skipped when it
        // equals config, and data is skipped when it equals either. With config and history both
        // set to 'simon' and data left at its default, two databases are created, simon and
        // simond.
        if (!historyDb.Equals(configDb))
        {
            builder.CreateDatabase(GetHistoryDbName());
            builder.UseDB(_MasterTable);
        }

        if (!dataDb.Equals(configDb) && !dataDb.Equals(historyDb))
        {
            builder.CreateDatabase(GetDataDbName());
            builder.UseDB(_MasterTable);
        }

        return builder.ToString().AsSuccess();
    }

    private string GetConfigDbName() =>
        _CustomConfigDbNameHasBeenSet ? _CustomConfigDbName : _DefaultConfigDbName;

    private string GetHistoryDbName() =>
        _CustomHistoryDbNameHasBeenSet ? _CustomHistoryDbName : _DefaultHistoryDbName;

    private string GetDataDbName() =>
        _CustomDataDbNameHasBeenSet ? _CustomDataDbName : _DefaultDataDbName;
}

[GenerateOneOf]
public partial class ScriptBuilderResult : OneOfBase<Success<string>, Error<ErrorData>>;

internal static class StringBuilderExtensions
{
    internal static StringBuilder CreateSystemUser(this StringBuilder builder, string username, string password)
    {
        // The existence check lets the login block run again without failing. The name is escaped
        // as a string literal here and as a bracketed identifier below.
        builder
            .Append("IF NOT EXISTS (SELECT * FROM sys.sql_logins WHERE name = '").Append(AsLiteral(username)).AppendLine("')");

        builder.AppendLine("BEGIN");

        builder
            .Append("CREATE LOGIN [").Append(AsIdentifier(username)).Append("] WITH PASSWORD = '").Append(AsLiteral(password)).AppendLine("', CHECK_POLICY = OFF;");

        builder
            .Append("ALTER SERVER ROLE [sysadmin] ADD MEMBER [").Append(AsIdentifier(username)).AppendLine("];");

        builder.AppendLine("END");

        builder.Commit();

        return builder;
    }

    internal static StringBuilder CreateDatabase(this StringBuilder builder, string database)
    {
        builder
            .Append("IF NOT EXISTS (SELECT * FROM sys.databases WHERE name = '").Append(AsLiteral(database)).AppendLine("')");

        builder.AppendLine("BEGIN");

        builder
            .Append("CREATE DATABASE [").Append(AsIdentifier(database)).AppendLine("];");

        builder.AppendLine("END");

        builder.Commit();

        builder.UseDB(database);

        return builder;
    }

    internal static StringBuilder UseDB(this StringBuilder builder, string db)
    {
        builder.Append("USE [").Append(AsIdentifier(db)).AppendLine("];");

        builder.Commit();

        return builder;
    }

    internal static StringBuilder Commit(this StringBuilder builder)
    {
        // GO separates batches for client tools such as sqlcmd and SSMS and is not a T-SQL
        // statement; the blank line only spaces out the output.
        builder.AppendLine("GO");
        builder.AppendLine();

        return builder;
    }

    /// <summary>
    /// Doubling single quotes keeps a value inside its quotes, so it's becomes it''s; null becomes
    /// empty.
    /// </summary>
    private static string AsLiteral(string value) => value?.Replace("'", "''") ?? string.Empty;

    /// <summary>
    /// Doubling ] keeps a name inside its brackets, so a]b becomes [a]]b]; null becomes empty.
    /// </summary>
    private static string AsIdentifier(string value) => value?.Replace("]", "]]") ?? string.Empty;
}
