/*
 * Turns a module's interaction arguments and their choices into observable objects that a UI can
 * bind to, and turns a user's selection back into an argument value. The transform methods build
 * one data object per argument, attach its choices, and preselect the choice that matches the
 * default. Changing the selection then flows one way: SelectedChoice or SelectedTextValue sets
 * SelectedValue, and AsResult reads SelectedValue. HostModuleInformation separately lists a
 * module's identity, start time, commands and requests.
 */
namespace SiMon_Common.Models
{
    using CommunityToolkit.Mvvm.ComponentModel;
    using SiMon_Classes;
    using SiMon_Common.Extensions;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;

    public class HostModuleInformation
    {
        public DateTime RunningSince { get; set; }
        public Guid ModuleId { get; set; }
        public string ModuleName { get; set; } = string.Empty;

        public List<HostModuleCommand> ModuleCommands { get; set; } = new();

        public List<HostModuleRequest> ModuleRequests { get; set; } = new();
    }

    public partial class HostModuleInteractionArgumentData : ObservableObject
    {
        public ObservableCollection<HostModuleInteractionArgumentChoiceData> Choices { get; } = new();

        public HostModuleInteractionArgumentData(string name, string description, HostModuleInteractionArgumentType argumentType, object? defaultValue)
        {
            Name = name;
            Description = description;
            ArgumentType = argumentType;
            DefaultValue = defaultValue;
        }

        public string Name { get; }
        public string Description { get; }
        public HostModuleInteractionArgumentType ArgumentType { get; }
        public object? DefaultValue { get; }

        [ObservableProperty]
        private bool _HasChoices = false;

        [ObservableProperty]
        private bool _IsSelected = false;

        [ObservableProperty]
        private object? _SelectedValue;

        [ObservableProperty]
        private string? _SelectedTextValue;

        [ObservableProperty]
        private HostModuleInteractionArgumentChoiceData? _SelectedChoice;

        public void SetChoices(IEnumerable<HostModuleInteractionArgumentChoiceData> choices)
        {
            // HasChoices is worked out from the count after adding, so an empty sequence leaves it
            // false.
            Choices.AddRange(choices);
            HasChoices = Choices.Count > 0;
            if (DefaultValue != null)
            {
                // A choice matches when its value Equals the default. Choices with a null value
                // are skipped. If nothing matches, no choice is selected and SelectedValue stays
                // null rather than taking the default.
                var defaultChoice = Choices.FirstOrDefault(x => x.Value?.Equals(DefaultValue) ?? false);
                if (defaultChoice != null)
                {
                    SelectedChoice = defaultChoice;
                }
            }
        }

        public void SelectChoice(HostModuleInteractionArgumentChoiceData choice)
        {
            SelectedChoice = choice;
        }

        /// <summary>
        /// The generated setters call this hook only when the value actually changes, so each real
        /// change is traced once.
        /// </summary>
        partial void OnSelectedValueChanged(object? value)
        {
            System.Diagnostics.Trace.TraceInformation($"Value for argument '{Name}' changed to '{value ?? "?"}'");
        }

        partial void OnSelectedTextValueChanged(string? value)
        {
            // Free text entry goes into SelectedValue as a string, so AsResult sends it untyped.
            SelectedValue = value;
        }

        partial void OnSelectedChoiceChanged(HostModuleInteractionArgumentChoiceData? value)
        {
            // Setting the choice back to null leaves the previous SelectedValue in place.
            if (value is null)
                return;
            // Assigning SelectedValue here triggers OnSelectedValueChanged, which traces the new
            // value.
            SelectedValue = value.Value;
        }
    }

    public class HostModuleInteractionArgumentChoiceData : ObservableObject
    {
        /// <summary>
        /// The first eight hex digits of a new Guid, giving each choice instance a short random id.
        /// </summary>
        public string Id { get; } = Guid.NewGuid().ToString().Substring(0,8);

        public HostModuleInteractionArgumentChoiceData(string description, HostModuleInteractionArgumentType argumentType, object? value)
        {
            Description = description;
            ArgumentType = argumentType;
            Value = value;
        }

        public string Description { get; }
        public HostModuleInteractionArgumentType ArgumentType { get; }

        public object? Value { get; }
    }

    public static class HostModuleInteractionArgumentDataExtensions
    {
        /// <summary>
        /// Only the current SelectedValue is taken. An argument nothing was selected for yields a
        /// null Value, not its DefaultValue.
        /// </summary>
        public static HostModuleInteractionArgumentValue AsResult(this HostModuleInteractionArgumentData dataItem)
        {
            var resultItem = new HostModuleInteractionArgumentValue()
            {
                ArgumentType = dataItem.ArgumentType,
                Name = dataItem.Name,
                Value = dataItem.SelectedValue
            };
            return resultItem;                
        }

        /// <summary>
        /// The method is lazy. Each enumeration builds fresh data objects, so selections made on
        /// one enumeration's items are not seen by the next.
        /// </summary>
        public static IEnumerable<HostModuleInteractionArgumentData> TransformInteractionArguments(this IEnumerable<HostModuleInteractionArgument> arguments)
        {
            foreach (var argument in arguments)
            {
                var argumentData = new HostModuleInteractionArgumentData(argument.Name,
                    argument.Description,
                    argument.ArgumentType,
                    argument.DefaultValue);

                // The lazy choice sequence is used up at once by SetChoices, inside this same
                // iteration.
                var choiceData = TransformArgumentChoices(argument.Choices);
                argumentData.SetChoices(choiceData);

                yield return argumentData;
            }
        }

        public static IEnumerable<HostModuleInteractionArgumentChoiceData> TransformArgumentChoices(this IEnumerable<HostModuleInteractionArgumentChoice> choices)
        {
            foreach (var choice in choices)
            {
                var choiceData = new HostModuleInteractionArgumentChoiceData(choice.Description,
                    choice.ArgumentType,
                    choice.Value);
                
                yield return choiceData;
            }
        }
    }
}
