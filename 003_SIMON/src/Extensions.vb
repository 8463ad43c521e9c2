' Builds the request objects that describe a configuration load or write from a load-type or
' write-type enum. The load builder starts with an unfiltered input and adds one identifier pair
' for lookups by ID or by name, taking the value from the caller. The write builder sets a single
' upsert operation, chooses how much data is written and can ask for a column back. Enum values
' without a case throw.
Imports System.Runtime.CompilerServices

Public Module Extensions
    <Extension>
    Public Function GetDKLoadInput(input As enumDKLoadType, Optional additionalInfo As Object = Nothing) As clsDKLoadInput
        Dim localOutput As New clsDKLoadInput

        ' FullLoad leaves the identifier list empty. LoadByID with 42, for example, yields the
        ' single pair ("id", 42), which is joined by the default And connector.
        Select Case input
            Case enumDKLoadType.FullLoad
                'No special filter
            Case enumDKLoadType.LoadByID
                ' The keyed loads need additionalInfo; a missing value throws instead of silently
                ' producing an unfiltered load.
                If additionalInfo Is Nothing Then
                    Throw New Exception("AdditionalInfo was nothing")
                Else
                    localOutput.IdentifierInformation.Identifiers.Add(("id", additionalInfo))
                End If
            Case enumDKLoadType.LoadBySName
                If additionalInfo Is Nothing Then
                    Throw New Exception("AdditionalInfo was nothing")
                Else
                    localOutput.IdentifierInformation.Identifiers.Add(("sname", additionalInfo))
                End If
            Case Else
                Throw New Exception("No Fitting enumLoadType provided")
        End Select

        Return localOutput
    End Function

    <Extension>
    Public Function GetDKWriteInput(writeType As enumDKWriteType) As clsDKWriteInput
        Dim localOutput As New clsDKWriteInput

        ' All five cases add one Upsert operation keyed on "sname". They differ only in the data
        ' scope (full, without last value and date, or minimal) and in whether "ID" is returned.
        Select Case writeType
            Case enumDKWriteType.upsertFullBySName
                localOutput.OrderOfOperations.Add(DBOperationsWriting.Upsert)

                localOutput.DataInformationUpsert = DBDKWriteDataInformation.full
                localOutput.IdentifierInformationUpsert.Identifiers.Add(("sname", ""))

            Case enumDKWriteType.upsertFullBySNameReturningID
                localOutput.OrderOfOperations.Add(DBOperationsWriting.Upsert)

                localOutput.DataInformationUpsert = DBDKWriteDataInformation.full
                localOutput.IdentifierInformationUpsert.Identifiers.Add(("sname", ""))
                ' The two ReturningID variants are the only cases that set ReturningFieldUpsert.
                localOutput.ReturningFieldUpsert = "ID"

            Case enumDKWriteType.upsertWithoutLastValues
                localOutput.OrderOfOperations.Add(DBOperationsWriting.Upsert)

                localOutput.DataInformationUpsert = DBDKWriteDataInformation.withoutLastValueAndDate
                localOutput.IdentifierInformationUpsert.Identifiers.Add(("sname", ""))

            Case enumDKWriteType.upsertWithoutLastValuesReturningID
                localOutput.OrderOfOperations.Add(DBOperationsWriting.Upsert)

                localOutput.DataInformationUpsert = DBDKWriteDataInformation.withoutLastValueAndDate
                localOutput.IdentifierInformationUpsert.Identifiers.Add(("sname", ""))
                localOutput.ReturningFieldUpsert = "ID"

            Case enumDKWriteType.upsertForWeather
                localOutput.OrderOfOperations.Add(DBOperationsWriting.Upsert)

                localOutput.DataInformationUpsert = DBDKWriteDataInformation.onlyMinimalInfo
                localOutput.IdentifierInformationUpsert.Identifiers.Add(("sname", ""))

            Case Else
                ' Any other write type throws, with the same message the load builder uses.
                Throw New Exception("No Fitting enumLoadType provided")
        End Select

        Return localOutput
    End Function
End Module
