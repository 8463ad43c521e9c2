// Stand-in for the MahApps.Metro package: only the members SiMon uses.
// DateTimePicker (010 simonDateTimePicker, simonDiagramm, simondiagramm2, winSimonTextChange) with the properties
// those set or read; SelectedDateTimeChanged is raised whenever SelectedDateTime changes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace MahApps.Metro.Controls
{
    /// <summary>
    /// Only HourMinute exists in this stub, while the library's TimePartVisibility also names other
    /// time parts and combinations, so XAML or code that uses another value fails against this
    /// stub.
    /// </summary>
    public enum TimePartVisibility
    {
        HourMinute
    }

    /// <summary>
    /// Only Long exists in this stub; the library's TimePickerFormat also has Short.
    /// </summary>
    public enum TimePickerFormat
    {
        Long
    }

    /// <summary>
    /// This stub sets no template or default style, so unlike the library control it shows no text
    /// box, calendar or clock, and SelectedDateTime changes only through code or bindings.
    /// </summary>
    public class DateTimePicker : Control
    {
        /// <summary>
        /// None of the calls below pass a change callback, so setting IsDropDownOpen, DisplayDate,
        /// IsReadOnly and the rest only stores the value. For example, IsDropDownOpen = true opens
        /// no popup here, as it does in the library.
        /// </summary>
        private static DependencyProperty Register<T>(string name, T defaultValue, PropertyChangedCallback changed = null) =>
            DependencyProperty.Register(name, typeof(T), typeof(DateTimePicker), new FrameworkPropertyMetadata(defaultValue, changed));

        public static readonly DependencyProperty SelectedDateTimeProperty =
            DependencyProperty.Register(nameof(SelectedDateTime), typeof(DateTime?), typeof(DateTimePicker),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedDateTimeChanged));
        public static readonly DependencyProperty IsDropDownOpenProperty = Register(nameof(IsDropDownOpen), false);
        public static readonly DependencyProperty CultureProperty = Register<CultureInfo>(nameof(Culture), null);
        public static readonly DependencyProperty CalendarStyleProperty = Register<Style>(nameof(CalendarStyle), null);
        public static readonly DependencyProperty DisplayDateProperty = Register(nameof(DisplayDate), DateTime.Today);
        public static readonly DependencyProperty DisplayDateEndProperty = Register<DateTime?>(nameof(DisplayDateEnd), null);
        public static readonly DependencyProperty DisplayDateStartProperty = Register<DateTime?>(nameof(DisplayDateStart), null);
        public static readonly DependencyProperty FirstDayOfWeekProperty = Register(nameof(FirstDayOfWeek), DayOfWeek.Monday);
        public static readonly DependencyProperty HandVisibilityProperty = Register(nameof(HandVisibility), TimePartVisibility.HourMinute);
        public static readonly DependencyProperty PickerVisibilityProperty = Register(nameof(PickerVisibility), TimePartVisibility.HourMinute);
        public static readonly DependencyProperty HoursItemStringFormatProperty = Register<string>(nameof(HoursItemStringFormat), null);
        public static readonly DependencyProperty MinutesItemStringFormatProperty = Register<string>(nameof(MinutesItemStringFormat), null);
        public static readonly DependencyProperty SecondsItemStringFormatProperty = Register<string>(nameof(SecondsItemStringFormat), null);
        public static readonly DependencyProperty IsClockVisibleProperty = Register(nameof(IsClockVisible), true);
        public static readonly DependencyProperty IsReadOnlyProperty = Register(nameof(IsReadOnly), false);
        public static readonly DependencyProperty IsTodayHighlightedProperty = Register(nameof(IsTodayHighlighted), true);
        public static readonly DependencyProperty OrientationProperty = Register(nameof(Orientation), Orientation.Horizontal);
        public static readonly DependencyProperty SelectedDateFormatProperty = Register(nameof(SelectedDateFormat), DatePickerFormat.Short);
        public static readonly DependencyProperty SelectedTimeFormatProperty = Register(nameof(SelectedTimeFormat), TimePickerFormat.Long);
        public static readonly DependencyProperty SourceHoursProperty = Register<ICollection<int>>(nameof(SourceHours), null);
        public static readonly DependencyProperty SourceMinutesProperty = Register<ICollection<int>>(nameof(SourceMinutes), null);
        public static readonly DependencyProperty SourceSecondsProperty = Register<ICollection<int>>(nameof(SourceSeconds), null);

        public static readonly RoutedEvent SelectedDateTimeChangedEvent =
            EventManager.RegisterRoutedEvent(nameof(SelectedDateTimeChanged), RoutingStrategy.Bubble, typeof(RoutedPropertyChangedEventHandler<DateTime?>), typeof(DateTimePicker));

        public event RoutedPropertyChangedEventHandler<DateTime?> SelectedDateTimeChanged
        {
            add => AddHandler(SelectedDateTimeChangedEvent, value);
            remove => RemoveHandler(SelectedDateTimeChangedEvent, value);
        }

        private static void OnSelectedDateTimeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) =>
            ((DateTimePicker)d).RaiseEvent(new RoutedPropertyChangedEventArgs<DateTime?>((DateTime?)e.OldValue, (DateTime?)e.NewValue, SelectedDateTimeChangedEvent));

        public DateTime? SelectedDateTime { get => (DateTime?)GetValue(SelectedDateTimeProperty); set => SetValue(SelectedDateTimeProperty, value); }
        public bool IsDropDownOpen { get => (bool)GetValue(IsDropDownOpenProperty); set => SetValue(IsDropDownOpenProperty, value); }
        public CultureInfo Culture { get => (CultureInfo)GetValue(CultureProperty); set => SetValue(CultureProperty, value); }
        public Style CalendarStyle { get => (Style)GetValue(CalendarStyleProperty); set => SetValue(CalendarStyleProperty, value); }
        public DateTime DisplayDate { get => (DateTime)GetValue(DisplayDateProperty); set => SetValue(DisplayDateProperty, value); }
        public DateTime? DisplayDateEnd { get => (DateTime?)GetValue(DisplayDateEndProperty); set => SetValue(DisplayDateEndProperty, value); }
        public DateTime? DisplayDateStart { get => (DateTime?)GetValue(DisplayDateStartProperty); set => SetValue(DisplayDateStartProperty, value); }
        public DayOfWeek FirstDayOfWeek { get => (DayOfWeek)GetValue(FirstDayOfWeekProperty); set => SetValue(FirstDayOfWeekProperty, value); }
        public TimePartVisibility HandVisibility { get => (TimePartVisibility)GetValue(HandVisibilityProperty); set => SetValue(HandVisibilityProperty, value); }
        public TimePartVisibility PickerVisibility { get => (TimePartVisibility)GetValue(PickerVisibilityProperty); set => SetValue(PickerVisibilityProperty, value); }
        public string HoursItemStringFormat { get => (string)GetValue(HoursItemStringFormatProperty); set => SetValue(HoursItemStringFormatProperty, value); }
        public string MinutesItemStringFormat { get => (string)GetValue(MinutesItemStringFormatProperty); set => SetValue(MinutesItemStringFormatProperty, value); }
        public string SecondsItemStringFormat { get => (string)GetValue(SecondsItemStringFormatProperty); set => SetValue(SecondsItemStringFormatProperty, value); }
        public bool IsClockVisible { get => (bool)GetValue(IsClockVisibleProperty); set => SetValue(IsClockVisibleProperty, value); }
        public bool IsReadOnly { get => (bool)GetValue(IsReadOnlyProperty); set => SetValue(IsReadOnlyProperty, value); }
        public bool IsTodayHighlighted { get => (bool)GetValue(IsTodayHighlightedProperty); set => SetValue(IsTodayHighlightedProperty, value); }
        public Orientation Orientation { get => (Orientation)GetValue(OrientationProperty); set => SetValue(OrientationProperty, value); }
        public DatePickerFormat SelectedDateFormat { get => (DatePickerFormat)GetValue(SelectedDateFormatProperty); set => SetValue(SelectedDateFormatProperty, value); }
        public TimePickerFormat SelectedTimeFormat { get => (TimePickerFormat)GetValue(SelectedTimeFormatProperty); set => SetValue(SelectedTimeFormatProperty, value); }
        public ICollection<int> SourceHours { get => (ICollection<int>)GetValue(SourceHoursProperty); set => SetValue(SourceHoursProperty, value); }
        public ICollection<int> SourceMinutes { get => (ICollection<int>)GetValue(SourceMinutesProperty); set => SetValue(SourceMinutesProperty, value); }
        public ICollection<int> SourceSeconds { get => (ICollection<int>)GetValue(SourceSecondsProperty); set => SetValue(SourceSecondsProperty, value); }
    }
}
