/*
 * Builds a component history row for a material lot transaction; the constructor stamps user and
 * time, and WriteDefault fills the rest and returns insert SQL.
 */
using System.Data;
using WipReference;

namespace MMS
{
	public class xMMSCompHist : xRec
	{
		MesObject _mo;
		Query _query;
		public xMMSCompHist( MesObject mo, string updatetime, Query q )
		{
			_mo = mo;
			_query = q;
			this["USERID"] = mo.userid;
			this["UPDATETIME"] = updatetime;
		}
		new public object this[ string item ]
		{
			get
			{
				return base[ item ];
			}
			
			set	
			{
				base[item] = value;
			}
		}
		public string WriteDefault( string histsid, string oldmlot, string transaction )
		{
			this["MMS_COMP_HIST_SID"] = _query.GetStoreProc(STORE_PROC.GET_SID);
			this["COMPONENTID"] = _mo.componentid;
			this["COMPONENTQTY"] = _mo.componentqty;
			// SQL Server treats TRANSACTION as a reserved word, so the column name is bracketed
			// there and left bare on other databases.
			if(_query.DbType == DBTYPE.MSSQL)
				this[ "["+"TRANSACTION"+"]" ] = transaction;
			else
				this[ "TRANSACTION" ] = transaction;
			this["MLOT"] = _mo.mlot;
			this["OLDMLOT"] = oldmlot;
			this["MMS_HIST_SID"] = histsid;
			return GetInsertSql("MES_MMS_COMP_HIST");
		}
	}
}
