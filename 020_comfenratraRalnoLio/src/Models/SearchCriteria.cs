/*
 * Holds one row of a search form: the chosen field, its operator and a lower and upper value,
 * raising change notifications for the bound view. For DateTime fields the string values and the
 * nullable DateTime values are kept in step, and reads format the strings from the DateTime side.
 * GetSaveField turns the row into a SearchFields entry for storage, SetProperties reads such an
 * entry back, and GetSearchField builds the field handed to the search. Range operators keep both
 * bounds in one string joined by the core's BetweenSeperator, so the operation must be known
 * before a value is split or joined.
 */
namespace com.fenratra.RalnoLio.Models
{
    using System;
    using System.Linq;
    using System.Windows.Input;
    using com.fenratra.RalnoLio.Utils;
    using Telerik.Windows.Controls;
    using InputMode = Telerik.Windows.Controls.InputMode;
    using XPlmComDataTypes;

    public class SearchCriteria : ViewModelBase 
    {
        /// <summary>
        /// Per-row width, where NaN means unset; ItemWidth then falls back to the shared
        /// globalItemWidth.
        /// </summary>
        private double itemWidth = double.NaN;

        /// <summary>
        /// Shared default width for every row without its own width. Because it is static, changing
        /// it affects all such rows at once.
        /// </summary>
        public static double globalItemWidth = 160;

        /// <summary>
        /// Supplies the main options (date picker mode, between separator) and the optional log
        /// used for operator parsing warnings.
        /// </summary>
        private Core core;

        /// <summary>
        /// Snapshot taken by SetDefaultValues in the saved-field format. It stays null until then,
        /// and RestoreDefault then does nothing because SetProperties returns on null.
        /// </summary>
        private IField defaultValues;

        /// <summary>
        /// Starts with the field's first operator, which is null if its operator list is empty, and
        /// with the configured date picker mode. A saved field, when given, then overrides them. No
        /// default snapshot is taken here.
        /// </summary>
        public SearchCriteria(SearchField searchField, Core core, IField field = null)
        {
            this.core = core;
            this.SearchField = searchField;
            this.Operation = searchField.OperatorList.FirstOrDefault();
            this.InputMode = core.MainOptions.DateTimePickerMode;
            this.SetProperties(field);
        }

        /// <summary>
        /// Copies the state of another row and takes a fresh default snapshot of it. ItemWidth is
        /// read through its getter, so a source without its own width passes on the global width
        /// current at copy time as a fixed width.
        /// </summary>
        public SearchCriteria(SearchCriteria other)
        {
            this.core = other.core;
            this.SearchField = other.SearchField;
            this.InputMode = other.InputMode;
            this.IsEnabled = other.IsEnabled;
            this.Visible = other.Visible;
            this.Operation = other.Operation;
            this.Value = other.Value;
            this.UpperValue = other.UpperValue;
            this.DateTimeValue = other.DateTimeValue;
            this.UpperDateTimeValue = other.UpperDateTimeValue;
            this.ItemWidth = other.ItemWidth;
            this.SetDefaultValues();
        }

        public SearchField SearchField { get; }

        public SearchOperation Operation
        {
            get
            {
                return this.operation;
            }

            set
            {
                this.operation = value;
                this.OnPropertyChanged("Operation");
            }
        }

        public double ItemWidth
        {
            get
            {
                if (!double.IsNaN(this.itemWidth))
                {
                    return this.itemWidth;
                }

                return globalItemWidth;
            }

            set
            {
                this.itemWidth = value;
            }
        }
        
        /// <summary>
        /// For DateTime fields the getter ignores the stored string and formats DateTimeValue: date
        /// only in DatePicker mode, otherwise date and time joined by a T. A null date yields null.
        /// The setter parses the text into DateTimeValue, which is null when unparseable, and still
        /// keeps the raw string.
        /// </summary>
        public string Value
        {
            get
            {
                if (this.SearchField.Type == SearchFieldType.DateTime)
                {
                    if (this.InputMode == InputMode.DatePicker)
                    {
                        return this.dateTimeValue?.ToString("yyyy-MM-dd");
                    }

                    return this.dateTimeValue?.ToString("yyyy-MM-ddTHH:mm:ss");
                }

                return this.value;
            }

            set
            {
                if (this.SearchField.Type == SearchFieldType.DateTime)
                {
                    this.DateTimeValue = DateTime.TryParse(value, out DateTime result)
                        ? (DateTime?)result
                        : null;
                }

                this.value = value;
                this.OnPropertyChanged("Value");
            }
        }

        /// <summary>
        /// Mirrors Value for the upper bound of range operations, formatting and parsing through
        /// UpperDateTimeValue in the same way.
        /// </summary>
        public string UpperValue
        {
            get
            {
                if (this.SearchField.Type == SearchFieldType.DateTime)
                {
                    if (this.InputMode == InputMode.DatePicker)
                    {
                        return this.upperDateTimeValue?.ToString("yyyy-MM-dd");
                    }

                    return this.upperDateTimeValue?.ToString("yyyy-MM-ddTHH:mm:ss");
                }

                return this.upperValue;
            }

            set
            {
                if (this.SearchField.Type == SearchFieldType.DateTime)
                {
                    this.UpperDateTimeValue = DateTime.TryParse(value, out DateTime result)
                                    ? (DateTime?)result
                                    : null;
                }

                this.upperValue = value;
                this.OnPropertyChanged("UpperValue");
            }
        }

        public DateTime? DateTimeValue
        {
            get
            {
                return this.dateTimeValue;
            }
            
            set
            {
                this.dateTimeValue = value;
                this.OnPropertyChanged("DateTimeValue");
            }
        }

        public DateTime? UpperDateTimeValue
        {
            get
            {
                return this.upperDateTimeValue;
            }

            set
            {
                this.upperDateTimeValue = value;
                this.OnPropertyChanged("UpperDateTimeValue");
            }
        }

        public InputMode InputMode
        {
            get
            {
                return this.inputMode;
            }

            set
            {
                this.inputMode = value;
                this.OnPropertyChanged("InputMode");
            }
        }

        /// <summary>
        /// Returns a new command on each read; the command parameter selects which bound Clear
        /// empties.
        /// </summary>
        public ICommand ClearCommand
        {
            get
            {
                return new DelegateCommand(this.Clear);
            }
        }

        public bool IsEnabled { get; set; } = true;

        public bool Visible { get; set; } = true;

        private SearchOperation operation;

        private string value;

        private string upperValue;

        private DateTime? dateTimeValue;

        private DateTime? upperDateTimeValue;

        private InputMode inputMode;

        /// <summary>
        /// Builds the storage form of the row: an IField named SearchFields with the combined value
        /// as its field value. Its attributes carry the field ID, the operator type name, and the
        /// enabled and visible flags as bool.ToString text. SetProperties and GetOperation read the
        /// same attribute names back.
        /// </summary>
        public IField GetSaveField()
        {
            IField ret = new CFieldClass();
            ret.Attributes = new CFieldCollectionClass();
            ret.Attributes.AddField("ID", this.SearchField.Id);
            ret.Attributes.AddField("Operation", this.Operation?.Type.ToString());
            ret.Attributes.AddField("Enabled", this.IsEnabled.ToString());
            ret.Attributes.AddField("Visible", this.Visible.ToString());
            ret.Name = "SearchFields";
            ret.Value = this.GetSearchFieldValue();

            return ret;
        }

        /// <summary>
        /// Builds the field passed to the search: named after the field's Property and valued with
        /// the combined search text. Its attributes come from a clone of the field's config. A
        /// Condition field holding the operator's PLMValue is then passed to Update2 on those
        /// attributes.
        /// </summary>
        public IField GetSearchField()
        {
            IField retVal = new CFieldClass();
            retVal.Name = this.SearchField?.Property;
            retVal.Value = this.GetSearchFieldValue();
            retVal.Attributes = this.SearchField.Config.clone();

            IField condition = new CFieldClass();
            condition.Name = "Condition";
            condition.Value = this.Operation.PLMValue;
            retVal.Attributes.Update2(condition);
            return retVal;
        }

        public void RestoreDefault()
        {
            this.SetProperties(this.defaultValues);
        }

        public void SetDefaultValues()
        {
            this.defaultValues = this.GetSaveField();
        }

        /// <summary>
        /// Resets both bounds in string and DateTime form. SetValue calls this when a stored range
        /// does not split into exactly two parts.
        /// </summary>
        public void ClearValues()
        {
            this.Value = string.Empty;
            this.UpperValue = string.Empty;
            this.DateTimeValue = null;
            this.UpperDateTimeValue = null;
        }

        /// <summary>
        /// For Between and NotBetween, joins both bounds with the configured separator, or returns
        /// an empty string if either bound is blank. Example with ";": Value 10 and UpperValue 20
        /// give "10;20", while Value 10 with an empty upper bound gives "". Other operators return
        /// Value unchanged.
        /// </summary>
        private string GetSearchFieldValue()
        {
            if (this.Operation.Type == SearchOperationType.Between || this.Operation.Type == SearchOperationType.NotBetween)
            {
                if (string.IsNullOrWhiteSpace(this.Value) || string.IsNullOrWhiteSpace(this.UpperValue))
                {
                    return string.Empty;
                }

                return this.Value + this.core.MainOptions.BetweenSeperator + this.UpperValue;
            }

            return this.Value;
        }

        /// <summary>
        /// Applies a saved field. Operation is set before SetValue because SetValue decides by the
        /// operator whether to split the text into two bounds.
        /// </summary>
        private void SetProperties(IField field)
        {
            if (field == null)
            {
                return;
            }

            this.IsEnabled = ConfigResolver.StrToBool(field.Attributes?.getItemByName2("Enabled"));
            this.Visible = ConfigResolver.StrToBool(field.Attributes?.getItemByName2("Visible"));
            this.Operation = this.GetOperation(field);
            this.SetValue(field.StringValue);
        }

        /// <summary>
        /// Splits range values on the separator with empty parts dropped and accepts exactly two
        /// parts. With ";", "10;20" gives 10 and 20, while "10;" (one part) or "1;2;3" (three
        /// parts) clears both bounds. For DateTime fields the dates are parsed here, and the Value
        /// setters parse them again.
        /// </summary>
        private void SetValue(string value)
        {
            if (this.Operation.Type == SearchOperationType.Between || this.Operation.Type == SearchOperationType.NotBetween)
            {
                string[] splittedValues = value.Split(new[] { this.core.MainOptions.BetweenSeperator }, StringSplitOptions.RemoveEmptyEntries);
                if (splittedValues.Length == 2)
                {
                    if (this.SearchField.Type == SearchFieldType.DateTime)
                    {
                        this.DateTimeValue = DateTime.TryParse(splittedValues[0], out DateTime result)
                            ? (DateTime?)result
                            : null;

                        this.UpperDateTimeValue = DateTime.TryParse(splittedValues[1], out DateTime result2)
                            ? (DateTime?)result2
                            : null;
                    }

                    this.Value = splittedValues[0];
                    this.UpperValue = splittedValues[1];
                }
                else
                {
                    this.ClearValues();
                }

                return;
            }

            if (this.SearchField.Type == SearchFieldType.DateTime)
            {
                this.DateTimeValue = DateTime.TryParse(value, out DateTime result)
                    ? (DateTime?)result
                    : null;
            }

            this.Value = value;
        }

        /// <summary>
        /// Reads the Operation attribute case-insensitively as an operator type and picks the
        /// matching entry of the field's operator list. If the text does not parse, or the field
        /// offers no such operator, a warning is logged when a log exists. In both cases the
        /// field's first operator is used, which is null for an empty list.
        /// </summary>
        private SearchOperation GetOperation(IField field)
        {
            var operation = field.Attributes?.getItemByName2("Operation");
            if (!Enum.TryParse(operation, true, out SearchOperationType result))
            {
                this.core.Log?.WriteWarning($"Parsing for value {operation} failed.");
                return this.SearchField.OperatorList.FirstOrDefault();
            }

            var returnValue = this.SearchField.OperatorList.FirstOrDefault(x => x.Type == result);

            if (returnValue == null)
            {
                returnValue = this.SearchField.OperatorList.FirstOrDefault();
                this.core.Log?.WriteWarning($"Operation {operation} is not valid for the search field.");
            }

            return returnValue;
        }

        /// <summary>
        /// Command handler: a string parameter equal to "upper" in any case clears the upper bound,
        /// and any other string clears the lower bound. A non-string parameter does nothing.
        /// </summary>
        private void Clear(object param)
        {
            if (!(param is string upper))
            {
                return;
            }

            if (upper.ToLower() == "upper")
            {
                this.UpperValue = string.Empty;
                this.UpperDateTimeValue = null;
                return;
            }

            this.Value = string.Empty;
            this.DateTimeValue = null;
        }
    }
}
