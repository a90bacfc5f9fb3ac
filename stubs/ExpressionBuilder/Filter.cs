// Stands in for the ExpressionBuilder library (not served): the members that DrareRio's filter
// managers call. A Filter<T> holds statements, each testing one property of T, read by
// reflection, against a value. A statement's connector joins it to the next one, and Or binds
// tighter than And: the statements read as clauses joined by And, a clause being true when one of
// its statements is. So "dead Or low, then synced" reads (dead or low) and synced, and the event
// filters' "not alive And not login And device Or door" reads not alive and not login and
// (device or door). A filter without statements lets everything through.
using System;
using System.Collections.Generic;
using System.Reflection;
using ExpressionBuilder.Common;
using ExpressionBuilder.Operations;

namespace ExpressionBuilder.Common
{
    public enum Connector
    {
        And,
        Or
    }
}

namespace ExpressionBuilder.Operations
{
    /// <summary>A comparison of a property's value with the statement's value.</summary>
    public sealed class Operation
    {
        public static readonly Operation EqualTo = new Operation(nameof(EqualTo), Equals);

        public static readonly Operation NotEqualTo = new Operation(nameof(NotEqualTo), (property, value) => !Equals(property, value));

        /// <summary>Text search: the property's text holds the value's, whatever the case.</summary>
        public static readonly Operation Contains = new Operation(nameof(Contains), (property, value) =>
            property != null && value != null && property.ToString().IndexOf(value.ToString(), StringComparison.CurrentCultureIgnoreCase) >= 0);

        readonly Func<object, object, bool> _Test;

        Operation(string name, Func<object, object, bool> test)
        {
            Name = name;
            _Test = test;
        }

        public string Name { get; }

        internal bool Test(object property, object value) => _Test(property, value);

        public override string ToString() => Name;
    }
}

namespace ExpressionBuilder.Generics
{
    public class FilterStatement<T>
    {
        public string PropertyId { get; set; }

        public Operation Operation { get; set; }

        public object Value { get; set; }

        /// <summary>The second value of a two-value operation; none of the three here takes one.</summary>
        public object Value2 { get; set; }

        public Connector Connector { get; set; }

        internal PropertyInfo Property { get; set; }

        internal bool Matches(T item) => Operation.Test(Property.GetValue(item), Value);
    }

    /// <summary>What By returns: the statement just added, whose connector can still be changed.</summary>
    public class FilterStatementConnection<T>
    {
        readonly Filter<T> _Filter;
        readonly FilterStatement<T> _Statement;

        internal FilterStatementConnection(Filter<T> filter, FilterStatement<T> statement)
        {
            _Filter = filter;
            _Statement = statement;
        }

        /// <summary>Joins the statement to the next one with Or.</summary>
        public Filter<T> Or
        {
            get
            {
                _Statement.Connector = Connector.Or;
                return _Filter;
            }
        }
    }

    public class Filter<T>
    {
        readonly List<FilterStatement<T>> _Statements = new List<FilterStatement<T>>();

        public void Clear() => _Statements.Clear();

        /// <summary>
        /// Marks where the caller starts a new set of statements; the connectors alone say how the
        /// sets join, so nothing needs keeping here.
        /// </summary>
        public void StartGroup()
        {
        }

        public FilterStatementConnection<T> By(string propertyId, Operation operation, object value, object value2 = null, Connector connector = Connector.And)
        {
            var statement = new FilterStatement<T>
            {
                PropertyId = propertyId, Operation = operation ?? throw new ArgumentNullException(nameof(operation)),
                Value = value, Value2 = value2, Connector = connector,
                Property = typeof(T).GetProperty(propertyId) ?? throw new ArgumentException(typeof(T).Name + " has no property " + propertyId, nameof(propertyId)),
            };
            _Statements.Add(statement);
            return new FilterStatementConnection<T>(this, statement);
        }

        public bool Matches(T item)
        {
            bool clause = false;
            foreach (var statement in _Statements)
            {
                clause = clause || statement.Matches(item);
                if (statement.Connector == Connector.And)
                {
                    if (!clause) return false;
                    clause = false;
                }
            }
            // Only a last statement joined by Or leaves a clause open.
            return clause || _Statements.Count == 0 || _Statements[_Statements.Count - 1].Connector == Connector.And;
        }

        public static implicit operator Func<T, bool>(Filter<T> filter) => filter.Matches;
    }
}
