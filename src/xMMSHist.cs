/*
 * Builds a material lot history row plus, when a reason is given, a linked comment row, and
 * returns their insert SQL in order. BridgeHist must run before GetSql, which reuses the
 * transaction time it sets.
 */
using System;
using System.Collections;
using System.Data;
using WipReference;

namespace MMS
{
	public class xMMSHist : xRec
	{
		MesObject _mo;
		Query _query;
		public xMMSHist( MesObject mo, Query q )
		{
			_mo = mo;
			_query = q;
		}

		public new object this[ string item ]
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
		public string Activity
		{
			get { return Convert.ToString(this["ACTIVITY"]); }
			set { this["ACTIVITY"] = value; }
		}
		public string SID
		{
			get { return Convert.ToString(this["MMS_HIST_SID"]); }
		}
		public void BridgeHist( xMMSLot mlot )
		{
			this["MMS_HIST_SID"] = _query.GetStoreProc(STORE_PROC.GET_SID);
			this["SEQUENCE"] = _query.GetStoreProc(STORE_PROC.GET_SEQ);
			// LASTSID records the lot's previous history SID; the lot is pointed at the new one at
			// the end, forming a chain.
			this["LASTSID"] = mlot["MMS_HIST_SID"];
			this["MLOT"] = mlot["MLOT"];
			this["MMS_MLOT_SID"] = mlot["MMS_MLOT_SID"];
			this["MATERIALNO"] = mlot["MATERIALNO"];
			this["TRANSACTIONTIME"] = mlot["UPDATETIME"];
			this["USERID"] = mlot["USERID"];
			// Both quantities come from the lot's current quantity, so this record shows no
			// change.
			this["OLDQTY"] = mlot["QUANTITY"];
			this["NEWQTY"] = mlot["QUANTITY"];
			this["RECTIME"] = _mo.recordtime;
			this["REMARK"] = _mo.remark;
			this["LINKSID"] = _mo.linksid;
			this["RULENAME"] = _mo.morulename;
			// if Tran has lot need get lot info 
			if(_mo.lot != null)
			{
				this["LOT"] = _mo.lot;
				// Only the first row of the lot attributes is read.
				DataView lotinfo = _query.GetLotSysAttr(_mo.lot);
				if(lotinfo != null)
				{
					this["OPERATION"] = lotinfo[0]["OPERATION"];
					this["OPERATIONSEQ"] = lotinfo[0]["OPERATIONSEQ"];
					this["LOTQTY"] = lotinfo[0]["QUANTITY"];
					this["EQUIPMENT"] = lotinfo[0]["RESOURCENAME"];
				}
			}
			mlot["MMS_HIST_SID"] = this["MMS_HIST_SID"];
			return;
		}
		public ArrayList GetSql()
		{
			ArrayList sqllistemp = new ArrayList();
			if( _mo.reason != null && _mo.reason.Length>0 )
			{
				xRec commsql = new xRec();
				commsql["MMS_COMM_SID"] = _query.GetStoreProc(STORE_PROC.GET_SID);
				commsql["REASON"] = _mo.reason;
				commsql["DESCR"] = _mo.desc;
				commsql["UPDATETIME"] = this["TRANSACTIONTIME"];
				// The comment SID is stored on this history row before its insert SQL is built
				// below, so the history references the comment.
				this["MMS_COMM_SID"] = commsql["MMS_COMM_SID"];
				sqllistemp.Add(commsql.GetInsertSql("MES_MMS_COMM"));
			}
			sqllistemp.Add(GetInsertSql("MES_MMS_HIST"));
			return sqllistemp;
		}
	}
}
