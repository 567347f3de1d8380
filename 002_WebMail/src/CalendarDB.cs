/*
 * Declares a selector for four database providers and a query interface. Each interface method
 * takes an SQL string, and all but one also take a NameValueCollection of parameters, returning a
 * DataTable, bool, int or object.
 */
using System;
using System.Collections.Specialized;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using MySql.Data.MySqlClient;

internal enum CalendarDBVariants
{
	MsSql = 0,
	OleDb = 1,
	MySql = 2,
	Odbc  = 3
}

public interface ICalendarDB
{
	DataTable ExecuteQuery(System.String sqlCmd);
	DataTable ExecuteQuery(System.String sqlCmd, NameValueCollection pars);
	int ExecuteNonQueryAndGetLastID(System.String sqlCmd, NameValueCollection pars);
	bool ExecuteNonQuery(System.String sqlCmd, NameValueCollection pars);
	object ExecuteScalar(System.String sqlCmd, NameValueCollection pars);
}
