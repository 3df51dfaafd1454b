/*
 * Declares the fixed codes used to describe database work: the kinds of CRUD action, the parameter
 * types of table columns, the custom attribute keys for field collections, and the logical and
 * comparison operators for WHERE conditions. Every enum is hidden from COM and numbered from 1, so
 * an unset value of 0 matches no member.
 */
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace ObroTec
{
    [ComVisible(false)]
    [Description("CRUD Actions")]
    public enum CRUDActions
    {
        CREATEDATABASE = 1,
        CREATETABLE = 2,
        CREATE = 3,
        UPDATE = 4,
        DELETE = 5,
        READ = 6,
        SQL = 7,
    }

    [ComVisible(false)]
    [Description("Parameter Types of table columns")]
    public enum SQLParameterType
    {
        /// <summary>
        /// The @ prefix lets C# keywords serve as member names, so these members are still named
        /// bool, int, double and so on.
        /// </summary>
        @bool = 1,
        int16 = 2,
        @int = 3,
        int64 = 4,
        @double = 5,
        @decimal = 6,
        @char = 7,
        @string = 8,
        datetime = 9,
        timestamp = 10,
        @object = 11,
        xml = 12
    }

    [ComVisible(false)]
    [Description("Custom Attribuates of the specified XmlFieldParameterCollection structure")]
    public enum XmlFieldParameterAttributes
    {
        SQLParameterType = 1,
        SQLParameterSize = 2
    }

    [ComVisible(false)]
    [Description("Custom Attribuates of the specified XmlFieldWhereCollection structure")]
    public enum XmlFieldWhereAttributes
    {
        SQLWhereOperators = 1,
        SQLWhereComparisonOperators = 2
    }

    [ComVisible(false)]
    public enum SQLWhereOperators
    {
        And = 1,
        Or = 2,
        AndNot = 3,
        OrNot = 4,
    }

    [ComVisible(false)]
    public enum SQLWhereComparisonOperators
    {
        EqualsTo = 1,
        NotEqual = 2,
        GreaterThan = 3,
        GreaterThanOrEqual = 4,
        LessThan = 5,
        LessThanOrEqual = 6,
        /// <summary>
        /// Between and In are the two comparison operators that take more than one value on the
        /// right-hand side.
        /// </summary>
        Between = 7,
        Like = 8,
        In = 9
    }


    [ComVisible(false)]
    [Description("Custom Attribuates of the specified XmlFieldCollection structure")]
    public enum XmlFieldCollectionAttributes
    {
        SQLOrderByList = 1,
        SQLOffset = 2,
        SQLFetch = 3

    }

}
