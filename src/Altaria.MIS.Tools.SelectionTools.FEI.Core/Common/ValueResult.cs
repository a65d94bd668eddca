using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Core.Common
{
    [DataContract]
    public abstract class ValueResult
    {
        [DataMember]
        ValueResultStatus Status { get; set; }

        /// <summary>
        /// Status is set only by the constructor or on read by the serializer, so validity is fixed
        /// once a result is created.
        /// </summary>
        public bool IsValid => Status == ValueResultStatus.Valid;

        protected ValueResult(ValueResultStatus status)
        {
            Status = status;
        }

        /// <summary>
        /// The struct constraint limits these results to value types, so Value can never be null.
        /// </summary>
        public static ValueResult<T> Valid<T>(T value) where T : struct
        {
            return ValueResult<T>.Valid(value);
        }

        public static ValueResult<T> Invalid<T>(T value) where T : struct
        {
            return ValueResult<T>.Invalid(value);
        }

        public static ValueResult<T> Invalid<T>() where T : struct
        {
            return ValueResult<T>.Invalid();
        }
    }

    /// <summary>
    /// Value is a data member beside the base class's status.
    /// </summary>
    [DataContract]
    public class ValueResult<T> : ValueResult where T : struct
    {
        [DataMember]
        public T Value { get; set; }

        private ValueResult(T value, ValueResultStatus status) : base(status)
        {
            Value = value;
        }

        public static ValueResult<T> Valid(T value)
        {
            return new ValueResult<T>(value, ValueResultStatus.Valid);
        }

        public static ValueResult<T> Invalid()
        {
            // With no value supplied, Value is default(T), for example 0 for int, so callers must
            // check IsValid first.
            return new ValueResult<T>(default(T), ValueResultStatus.Invalid);
        }

        public static ValueResult<T> Invalid(T value)
        {
            return new ValueResult<T>(value, ValueResultStatus.Invalid);
        }
    }

    [DataContract]
    public enum ValueResultStatus
    {
        [EnumMember]
        Valid = 1,
        [EnumMember]
        Invalid = 2
    }
}
