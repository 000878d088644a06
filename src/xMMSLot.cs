/*
 * Records material-lot transactions as batches of SQL that are committed together. These include
 * create, consume, quantity and status changes, attributes, components, split, merge, equipment
 * loading and archive. Most public operations follow one path: checkExist reloads the stored lot
 * row into this record, writeDefault stamps time and user, and _hist.BridgeHist copies the lot
 * into the history record. The lot's columns are then edited, and addLotSql, addHistSql and any
 * extra statements collect in _sqls until one _query.DoTrans call sends them as an array.
 * ExecuteTransaction chooses the operation by TRANSTYPE and turns any exception into a returned
 * message, while the shared MesObject _mo carries the request inputs and, through its tag row,
 * links the lot's TAG counter to the caller.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;

using WipReference;

namespace MMS
{
	/// <summary>
	/// Wraps one MES_MMS_MLOT row held as a data-row view by xDrvRec; within this class every
	/// column is read and written through the indexer, and checkExist replaces the row whenever it
	/// finds the stored lot.
	/// </summary>
	public class xMMSLot : xDrvRec
	{
		/// <summary>
		/// Statements run by _terminate; {0} receives the lot name after quote has doubled its
		/// single quotes.
		/// </summary>
		private const string SQL_TERMINATE_1 = @"DELETE FROM MES_MMS_MLOT_UPLOAD WHERE MLOT = '{0}'";
		private const string SQL_TERMINATE_2 = @"DELETE FROM MES_MMS_MLOT_UPLOAD_DETAIL WHERE MLOT = '{0}'";

		/// <summary>
		/// Lot name used by checkExist; ChildSplit switches it to the new sublot name so the
		/// existence check targets the lot being created.
		/// </summary>
		private string _mlot;
		/// <summary>
		/// Gateway for lookups, new SIDs and timestamps, error reporting and the final DoTrans.
		/// </summary>
		private Query _query;
		/// <summary>
		/// History record shared with the caller and, during split and merge, with the child lot
		/// objects built from this one.
		/// </summary>
		private xMMSHist _hist;
		/// <summary>
		/// Request inputs shared by every lot object built in one ExecuteTransaction call; several
		/// methods write back into it (tag, componentid, componentqty).
		/// </summary>
		private MesObject _mo;
		/// <summary>
		/// Pending SQL batch; getSql hands DoTrans a copy, so statements stay here until clearSql
		/// or Clear runs, and a later DoTrans on the same object would send them again.
		/// </summary>
		private ArrayList _sqls;

		private void init( string mlot, MesObject mo, xMMSHist hist, Query q )
		{
			_C _c = new _C();
			ERR _err = new ERR();

			_mlot = mlot;
			_mo = mo;
			_hist = hist;
			_query = q;
			_sqls = new ArrayList();
		}

		public xMMSLot( string mlot, MesObject mo, xMMSHist hist, Query q )
		{
			init( mlot, mo, hist, q );
		}

		/// <summary>
		/// The row is attached before init so MLOT can be read from it; split and merge build their
		/// child lots this way.
		/// </summary>
		public xMMSLot( DataRowView drv, MesObject mo, xMMSHist hist, Query q )
		{
			base.SetDrv( drv );
			string mlot = Convert.ToString( this[ "MLOT" ] );
			init( mlot, mo, hist, q );
		}

		public string Status
		{
			get{ return Convert.ToString( this[ "STATUS" ] ); }
			set{ this[ "STATUS" ] = value; }
		}

		public string MLot
		{
			get{ return Convert.ToString( this[ "MLOT" ] ); }
			set{ this[ "MLOT" ] = value; }
		}

		public string TransactionTime
		{
			get{ return Convert.ToString( this[ "UPDATETIME" ] ); }
			set{ this[ "UPDATETIME" ] = value; }
		}

		public string UserID
		{
			get{ return Convert.ToString( this[ "USERID" ] ); }
			set{ this[ "USERID" ] = value; }
		}

		/// <summary>
		/// Re-exposes the base indexer under the same name; reads and writes go straight to the
		/// underlying row.
		/// </summary>
		public new object this[ string item ]
		{
			get{ return base[ item ]; }
			set{ base[ item ] = value; }
		}

		/// <summary>
		/// Doubles single quotes so a value can sit inside a '...' SQL or RowFilter literal, e.g.
		/// A'B becomes A''B; a null value becomes an empty string through Convert.ToString.
		/// </summary>
		private static string quote( object value )
		{
			return Convert.ToString( value ).Replace( "'", "''" );
		}
		
		/// <summary>
		/// Stamps the row with a server timestamp from the TIMESTAMP procedure and the requesting
		/// user; TransactionTime and UserID read these back, so every record built later in the
		/// same operation shares that time and user.
		/// </summary>
		private void writeDefault()
		{
			this[ "UPDATETIME" ] = _query.GetStoreProc( STORE_PROC.TIMESTAMP );
			this[ "USERID" ] = _mo.userid;
		}

		private enum DbAct{ Insert = 1, Update = 2 }
		/// <summary>
		/// Queues the lot row SQL and keeps TAG as a change counter: an insert starts it at 1, and
		/// an update raises it by one (stored 4 becomes 5), so the UPDATE keyed on MLOT carries the
		/// new value.
		/// </summary>
		private void addLotSql( DbAct act )
		{
			switch( act )
			{
				case DbAct.Insert:
					this[ "TAG" ] = 1;
					_sqls.Add( GetInsertSql( "MES_MMS_MLOT" ) );
					break;
				case DbAct.Update:
					// TAG must convert to a long here; an empty or DBNull value makes
					// Convert.ToInt64 throw.
					long l = Convert.ToInt64( this[ "TAG" ] );
					this[ "TAG" ] = l + 1;
					// When the caller supplied its copy of the row in _mo.tag, the new TAG is
					// written into it and AcceptChanges clears its modified state, so the caller's
					// next request carries the value checkExist will find stored.
					if( _mo.tag != null )
					{
						_mo.tag[ "TAG" ] = l+1;
						_mo.tag.Row.AcceptChanges();
					}
					// The statement text is built now from the current column values; edits made
					// after this call need another addLotSql to reach the database.
					_sqls.Add( GetUpdateSql( "MES_MMS_MLOT", "MLOT", _mlot ) );
					break;
			}
		}
		private void addHistSql()
		{
			_sqls.AddRange( _hist.GetSql() );
		}
		private void addSql( string sql )
		{
			_sqls.Add( sql );
		}

		private void addSql( string[] sql )
		{
			for( int i = 0; i < sql.Length; i++ )
				_sqls.Add( sql[ i ] );
		}

		/// <summary>
		/// Copies the batch into a new array for DoTrans, leaving _sqls itself unchanged.
		/// </summary>
		private string[] getSql()
		{
			string[] sql = new string[ _sqls.Count ];
			_sqls.CopyTo( sql );

			return sql;
		}

		private void clearSql()
		{
			_sqls.Clear();
		}
		
		private enum CHK{ Exist = 0, NotExist = 1 }
		/// <summary>
		/// Loads the stored lot row by name and enforces whether it should exist: Exist reports
		/// T-WRN-00063 when the lot is missing, and NotExist reports T-ERR-00001 when it is
		/// present. When the lot is found, the stored row replaces the current one, so the
		/// operation then works on database values rather than the caller's.
		/// </summary>
		private void checkExist( CHK chk )
		{
			// _mlot takes precedence; the row's MLOT is only used when no name was given.
			object mlot = _mlot == null ? this[ "MLOT" ] : _mlot;
			DataView mv = _query.GetMLotSysAttr( mlot );
			if( mv == null && chk == CHK.Exist )
				_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::checkExist" ), Convert.ToString( mlot ) );
			if( mv != null && chk == CHK.NotExist )
				_query.ExceptionHandler( "T-ERR-00001", new Exception( "xMMSLot::checkExist" ), MLot ); 

			if( mv != null )
			{
				// TAG check: with a caller row in _mo.tag, the TAG in the current row (the
				// caller's copy, before replacement) must equal the stored one as text; e.g. "3"
				// held against "4" stored is reported as T-WRN-00001.
				if( _mo.tag != null )
				{
					string t1 = Convert.ToString( this[ "TAG" ] );
					string t2 = Convert.ToString( mv[ 0 ][ "TAG" ] );
					if( t2 != t1 )
						_query.ExceptionHandler( "T-WRN-00001", new Exception( "xMMSLot::checkExist" ), MLot );
				}			

				// Only the first returned row is used.
				this.SetDrv( mv[ 0 ] );
			}
		}

		private enum eSTATUS{ Error = 0, Active = 1, Hold = 2, Terminate = 3, Used = 4 }
		/// <summary>
		/// Maps STATUS text to eSTATUS. Both "terminated" and "Terminated" count as Terminate, and
		/// any other text, including empty, gives Error, which the status checks reject like Hold
		/// and Terminate, so only Active and Used lots pass those checks.
		/// </summary>
		private eSTATUS getCurrentStatus()
		{
			eSTATUS e = eSTATUS.Error;
			string s = Convert.ToString( this[ "STATUS" ] );
			switch( s )
			{
				case "Active": 	 { e = eSTATUS.Active; 	  break; }
				case "Hold":   	 { e = eSTATUS.Hold;   	  break; }
				case "terminated":
				case "Terminated": { e = eSTATUS.Terminate; break; }
				case "Used":   	 { e = eSTATUS.Used; 	  break; }
			}

			return e;
		}

		/// <summary>
		/// Auto-terminate check after a quantity change: if the new QUANTITY is at or below the
		/// material's ENDQTY while _mo.bIfAutoTerminate is set, the lot is marked Terminated. E.g.
		/// with ENDQTY 0, a lot going from 10 to 0 terminates, but one going to 2 does not.
		/// </summary>
		private void handleEmpty()
		{
			DataView dv = _query.GetMMSMaterial( Convert.ToString( this[ "MATERIALNO" ] ) );
			if( dv == null )
				_query.ExceptionHandler( "T-WRN-00135", new Exception( "xMMSLot::handleEmpty" ), MLot );

			// Runs after the caller has already stored the new QUANTITY; a negative result is
			// reported as T-ERR-00002.
			double consumeqty = Convert.ToDouble( this[ "QUANTITY" ] );
			double size = Convert.ToDouble( dv[ 0 ][ "ENDQTY" ] );
			
			if( consumeqty < 0 )
				_query.ExceptionHandler( "T-ERR-00002", new Exception( "xMMSLot::handleEmpty" ), MLot );

			if( consumeqty <= size && _mo.bIfAutoTerminate )
			{
				// The lot update queued here is built before Status changes, so it still holds the
				// previous status, and the caller's own addLotSql afterward writes Terminated.
				// Both calls raise TAG, so it grows by two (5 becomes 7). Activity changes only
				// after addHistSql, so the caller's later addHistSql is the one made with
				// MMSTerminated.
				addLotSql( DbAct.Update );
				addHistSql();
				this.Status = "Terminated";
				_hist.BridgeHist( this );
				_hist.Activity = "MMSTerminated";
			}				
		}

		/// <summary>
		/// Maps a transaction name to a component STATUS regardless of letter case: "SCRAP" and
		/// "scrap" both give Scrap, and Consume and Terminated work the same way, while anything
		/// else, including an empty string, gives Normal. transaction must not be null, since its
		/// Length is read.
		/// </summary>
		private string getCompStatus( string transaction )
		{
			string s = "Normal";
			// Capitalizes the first letter and lowers the rest; a one-letter or empty name is only
			// upper-cased.
			transaction = transaction.Length > 1 ? transaction.Substring( 0, 1 ).ToUpper() + transaction.Substring( 1 ).ToLower() : transaction.ToUpper();
			switch( transaction )
			{
				case "Scrap": s = "Scrap"; break;
				case "Consume": s = "Consume"; break;
				case "Terminated": s = "Terminated"; break;
			}

			return s;
		}

		/// <summary>
		/// Runs one operation chosen by the transaction type and returns null on success or the
		/// exception message on failure, so callers test for a non-null string instead of catching.
		/// Types not listed in the switch do nothing and also return null.
		/// </summary>
		public string ExecuteTransaction( TRANSTYPE transaction )
		{
			try
			{
				switch( transaction )
				{
					case TRANSTYPE.CreateMaterial:{ Create(); break; }
					case TRANSTYPE.ConsumeMaterial:{ Consume(); break; }
					case TRANSTYPE.SetMaterialCustomAttribute:{ SetAttribute(); break; }
					case TRANSTYPE.ModifyMaterialCustomAttribute:{ ModifyAttribute(); break; }
					case TRANSTYPE.TerminateMaterial:{ Terminate(); break; }
					case TRANSTYPE.UnterminateMaterial:{ Unterminate(); break; }
					case TRANSTYPE.SetMaterialComponent:{ SetComponent(); break; }
					case TRANSTYPE.ModifyMaterialComponent:{ ModifyComponent(); break; }
					case TRANSTYPE.SetMaterialComponentCustomAttribute:{ SetComponentAttribute(); break; }
					case TRANSTYPE.ModifyMaterialComponentCustomAttribute:{ ModifyComponentAttribute(); break; }
					// Scrap and Bonus share SetQuantity; the sign of _mo.mmsqty decides which
					// history activity is recorded.
					case TRANSTYPE.Scrap:{ SetQuantity(); break; }
					case TRANSTYPE.Bonus:{ SetQuantity(); break; }
					case TRANSTYPE.Hold:{ Hold(); break; }
					case TRANSTYPE.Release:{ Release(); break; }
					case TRANSTYPE.Split:
					{
						// The parent's reduced quantity is committed first, before the child lot
						// exists.
						ParentSplit();
						DataRowView drv = base.GetDrv();
						if( drv != null )
						{
							// The row, which now holds what ParentSplit wrote, is copied into a
							// detached clone table so the child's edits (new SID, name, quantity)
							// do not change the parent's row view.
							DataTable dt = drv.DataView.Table.Clone();
							DataRow dr = dt.NewRow();
							dr.ItemArray = drv.Row.ItemArray;
							dt.Rows.Add( dr );
							dt.AcceptChanges();
							drv = dt.DefaultView[ 0 ];
						}
						// The child shares _mo, _hist and _query with the parent.
						xMMSLot lot = new xMMSLot( drv, _mo, _hist, _query );
						lot.ChildSplit();
						// The parent's batch still holds the ParentSplit statements already sent,
						// so it is emptied before _terminate builds its own; without this they
						// would run a second time.
						clearSql();
						// Not forced: the parent is terminated only when its remaining quantity is
						// at or below ENDQTY and auto-terminate is on.
						_terminate( false );
						break;
					}
					case TRANSTYPE.Merge:
					{
						// The parent's quantity is raised by the sum of all sublot quantities
						// before any sublot is emptied.
						ParentMerge();
						xMMSLot sublot;
						for( int i = 0; i < (_mo.sublotinfo.Count); i++ )
						{
							// Each _mo.sublotinfo row becomes its own lot object; ChildMerge
							// empties it and links it to the parent's MMS_HIST_SID.
							// _terminate(false) may then close it, since 0 is at or below a
							// non-negative ENDQTY when auto-terminate is on.
							sublot = new xMMSLot( _mo.sublotinfo[ i ], _mo, _hist, _query );
							if( sublot.ChildMerge( this.MLot, _mo.sublotinfo[ i ], Convert.ToString( this[ "MMS_HIST_SID" ] ) ) )
								sublot._terminate( false );
						}
						break;
					}
					case TRANSTYPE.Archive:{ Archive(); break; }
					case TRANSTYPE.Load:{ Load(); break; }
					case TRANSTYPE.UnLoad:{ UnLoad(); break; }

					case TRANSTYPE.AddMLot:{ AddMLot(); break; }
					case TRANSTYPE.RemoveMLot:{ RemoveMLot(); break; }
					case TRANSTYPE.SubEqpAddMLot:{ SubEqpAddMLot(); break; }
					case TRANSTYPE.SubEqpRemoveMLot:{ SubEqpRemoveMLot(); break; }
					case TRANSTYPE.AddComment:{ AddComment(); break; }
				}

				return null;
			}
			catch( Exception ex )
			{
				// Only the message is returned; the exception object itself is dropped.
				return ex.Message;
			}
		}

		/// <summary>
		/// Requires that the lot does not exist yet, then fills defaults: a new SID, CREATEQTY
		/// equal to the requested QUANTITY, UPLOADQTY 0, STATUS Active, CREATETIME equal to the
		/// writeDefault stamp, MMS_HIST_SID 0, and UNIT/SUNIT copied from the material. One
		/// transaction inserts the lot, its history, one MES_MMS_ATTR row per attribute of
		/// _mo.lottemplate holding that attribute's default value, and a copy of the lot row in
		/// MES_MMS_MLOT_CREATE.
		/// </summary>
		public void Create()
		{
			checkExist( CHK.NotExist );
			writeDefault();

			string sid = _query.GetStoreProc( STORE_PROC.SID );

			this[ "MMS_MLOT_SID" ] = sid;
			this[ "CREATEQTY" ] = this[ "QUANTITY" ];
			this[ "UPLOADQTY" ] = 0;
			this[ "STATUS" ] = "Active";
			this[ "CREATETIME" ] = TransactionTime;
			this[ "MMS_HIST_SID" ] = 0;

			DataView dv = _query.GetMMSMaterial( this[ "MATERIALNO" ] );
			if( dv == null )
				_query.ExceptionHandler( "T-WRN-00135", new Exception( "xMMSLot::Create" ), this[ "MATERIALNO" ] );
			// Only the first material row is read.
			this[ "UNIT" ] = dv[ 0 ][ "UNIT" ];
			this[ "SUNIT" ] = dv[ 0 ][ "SUNIT" ];

			_hist.BridgeHist( this );

			_hist.Activity = "Created";
			
			addLotSql( DbAct.Insert );
			addHistSql();

			DataView mtv = _query.GetMLotTempAttr( _mo.lottemplate );
			if( mtv != null )
			{
				foreach( DataRowView drv in mtv )
				{
					xTable tbl = new xTable( _mo, TransactionTime, _query );
					tbl.WriteSid( "MMS_ATTR_SID" );
					tbl[ "MMS_MLOT_SID" ] = this[ "MMS_MLOT_SID" ];
					tbl[ "MMS_ATTR_INST_SID" ] = drv[ "MMS_ATTR_INST_SID" ];
					tbl[ "VALUE" ] = drv[ "DEFAULTVALUE" ];
					
					addSql( tbl.GetInsertSql( "MES_MMS_ATTR" ) );
				}
			}

			// Built after addLotSql set TAG to 1, so this copy carries the same values as the lot
			// insert.
			addSql( GetInsertSql( "MES_MMS_MLOT_CREATE" ) );

			_query.DoTrans( getSql() );			
		}

		/// <summary>
		/// Subtracts _mo.mmsqty from QUANTITY on an Active or Used lot (100 minus 30 leaves 70) and
		/// records the new quantity in history. handleEmpty then terminates the lot if the result
		/// is at or below the material's ENDQTY.
		/// </summary>
		public void Consume()
		{
			checkExist( CHK.Exist );
			if( this.getCurrentStatus() == eSTATUS.Terminate || this.getCurrentStatus() == eSTATUS.Hold || this.getCurrentStatus() == eSTATUS.Error )
				_query.ExceptionHandler( "T-WRN-00064", new Exception( "xMMSLot::Consume" ), MLot );

			writeDefault();
			_hist.BridgeHist( this );
			double beforeqty = Convert.ToDouble( this[ "QUANTITY" ] );
			double newqty = beforeqty - _mo.mmsqty;
			this[ "QUANTITY" ] = newqty;
			
			_hist.Activity = "MMSConsume";
			_hist[ "NEWQTY" ] = newqty;

			handleEmpty();

			addLotSql( DbAct.Update );
			addHistSql();

			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Adds a custom attribute value to the lot. The name must exist in MES_MMS_ATTR_INST with
		/// ACTIVEFLAG "T", and the lot must not have that attribute yet (T-WRN-00134). The new
		/// MES_MMS_ATTR row gets a fresh SID and the lot's MMS_MLOT_SID, and the lot update and
		/// history go into the same transaction.
		/// </summary>
		public void SetAttribute()
		{
			this.checkExist( CHK.Exist );
			this.writeDefault();
			_hist.BridgeHist( this );

			_hist.Activity = "MMSSetAttribute";

			string strSQL = @"SELECT MMS_ATTR_INST_SID,ATTRIBUTENAME,DESCR,DATATYPE,DEFAULTVALUE,CHECKTYPE,CHECKCONDITION,UNIT,STATUS,ACTIVEFLAG,TAG,USERID,UPDATETIME FROM MES_MMS_ATTR_INST WHERE ATTRIBUTENAME = '{0}'";
			// The attribute name is quoted before it is formatted into the literal.
			strSQL = String.Format( strSQL, quote( _mo.attribute ) );

			DataView dataView = _query.DoQuery( strSQL );

			if( dataView == null )
				_query.ExceptionHandler( "T-WRN-00115", new Exception( "xMMSLot::SetAttribute" ), _mo.attribute );

			String strActiveFlag = Convert.ToString( dataView[ 0 ][ "ACTIVEFLAG" ] );
			if( strActiveFlag != "T" )
				_query.ExceptionHandler( "T-WRN-00133", new Exception( "xMMSLot::SetAttribute" ), _mo.attribute );

			// Looked up by _mo.mlot rather than by this lot's stored name.
			DataView dvCustAttr = _query.GetMLotCustAttr( _mo.mlot, _mo.attribute );
			if( dvCustAttr != null )
				_query.ExceptionHandler( "T-WRN-00134", new Exception( "xMMSLot::SetAttribute" ), _mo.attribute );

			xRec xRecord = new xRec();
			xRecord[ "MMS_MLOT_SID" ] = this[ "MMS_MLOT_SID" ];

			xRecord[ "MMS_ATTR_SID" ] = _query.GetStoreProc( STORE_PROC.SID );
			xRecord[ "MMS_ATTR_INST_SID" ] = dataView[ 0 ][ "MMS_ATTR_INST_SID" ];
			xRecord[ "VALUE" ] = _mo.value;
			xRecord[ "USERID" ] = _mo.userid;
			xRecord[ "UPDATETIME" ] = TransactionTime;

			this.addSql( xRecord.GetInsertSql( "MES_MMS_ATTR" ) );

			_hist[ "NEWVALUE" ] = _mo.value;
			_hist[ "ATTRIBUTE" ] = _mo.attribute;

			this.addLotSql( DbAct.Update );
			this.addHistSql();

			_query.DoTrans( this.getSql() );
		}

		/// <summary>
		/// SYS writes the value into the lot's own column named by _mo.attribute, so it goes out
		/// with the lot update. CUST rewrites the existing MES_MMS_ATTR row by its MMS_ATTR_SID and
		/// reports T-WRN-00115 when that row is absent, and any other attrtype is reported as
		/// T-WRN-00141. In both accepted cases the old value is kept in the history's OLDVALUE.
		/// </summary>
		public void ModifyAttribute()
		{
			checkExist( CHK.Exist );
			writeDefault();
			_hist.BridgeHist( this );

			if( _mo.attrtype == "SYS" )
			{
				_hist[ "OLDVALUE" ] = this[ _mo.attribute ];
				this[ _mo.attribute ] = _mo.value;
			}
			else if( _mo.attrtype == "CUST" )
			{
				DataView dvCustAttr = _query.GetMLotCustAttr( _mo.mlot, _mo.attribute );
				if( dvCustAttr == null )
					_query.ExceptionHandler( "T-WRN-00115", new Exception( "xMMSLot::ModifyAttribute" ), _mo.attribute );

				xRecord _record = new xRecord( dvCustAttr[ 0 ], _query );
				_hist[ "OLDVALUE" ] = _record[ "VALUE" ];
				_record[ "VALUE" ] = _mo.value;
				_record.WriteUpdateTime( TransactionTime );
				_record.WriteUserID( UserID );
				addSql( _record.GetUpdateSql( "MES_MMS_ATTR", "MMS_ATTR_SID" ) );
			}
			else
				_query.ExceptionHandler( "T-WRN-00141", new Exception( "xMMSLot::ModifyAttribute" ), MLot );

			_hist.Activity = "MMSModifyAttribute";
			_hist[ "ATTRIBUTE" ] = _mo.attribute;
			_hist[ "ATTRIBUTETYPE" ] = _mo.attrtype;
			_hist[ "NEWVALUE" ] = _mo.value;

			addLotSql( DbAct.Update );
			addHistSql();
			
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Only Active or Used lots are accepted; termination is forced, so quantity against ENDQTY
		/// and the auto-terminate flag are ignored.
		/// </summary>
		public void Terminate()
		{
			checkExist( CHK.Exist );
			if( this.getCurrentStatus() == eSTATUS.Terminate || this.getCurrentStatus() == eSTATUS.Hold || this.getCurrentStatus() == eSTATUS.Error )
				_query.ExceptionHandler( "T-WRN-00064", new Exception( "xMMSLot::Terminate" ),MLot );

			_terminate(true);
		}

		/// <summary>
		/// Sets STATUS to Terminated and deletes the lot's rows from both upload tables, all in one
		/// transaction. A negative quantity is reported first as T-ERR-00002. Without bForce it
		/// returns early unless QUANTITY is at or below ENDQTY and auto-terminate is on: with
		/// ENDQTY 0.5, a quantity of 0.2 terminates and 3 returns.
		/// </summary>
		private void _terminate(bool bForce)
		{
			DataView dv = _query.GetMMSMaterial( Convert.ToString( this[ "MATERIALNO" ] ) );
			if( dv == null )
				_query.ExceptionHandler( "T-WRN-00135", new Exception( "xMMSLot::_terminate" ), MLot );

			double size = Convert.ToDouble( dv[ 0 ][ "ENDQTY" ] );
			double qty = Convert.ToDouble( this[ "QUANTITY" ] );
			if( qty < 0 )
				_query.ExceptionHandler( "T-ERR-00002", new Exception( "xMMSLot::_terminate" ), MLot );

			if( qty > size && !bForce )
				return;
			if( qty <= size && !_mo.bIfAutoTerminate && !bForce )
				return;

			writeDefault();
			this[ "STATUS" ] = "Terminated";
			_hist.BridgeHist( this );

			_hist.Activity = "Terminated";

			// History is queued before the lot update here, the reverse of most operations.
			addHistSql();

			addLotSql( DbAct.Update );

			string sql = string.Format( SQL_TERMINATE_1, quote( MLot ) );
			addSql( sql );
			sql = string.Format( SQL_TERMINATE_2, quote( MLot ) );
			addSql( sql );

			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Only a lot in Terminate status is accepted, and it returns to Active.
		/// </summary>
		public void Unterminate()
		{
			checkExist( CHK.Exist );
			if( this.getCurrentStatus() != eSTATUS.Terminate )
				_query.ExceptionHandler( "T-WRN-00065", new Exception( "xMMSLot::Unterminate" ), MLot );

			writeDefault();
			_hist.BridgeHist( this );
			this.Status = "Active";

			_hist.Activity = "MMSUnterminated";

			addLotSql( DbAct.Update );			
			addHistSql();
			
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Rejected for Terminate, Hold and Error statuses. For each row in _mo.compinfo it inserts
		/// a MES_MMS_COMP row with a fresh MMS_COMP_SID, STATUS Normal and this lot as both the
		/// creating and the current lot. It also inserts a MES_MMS_COMP_HIST row with transaction
		/// Create, linked to the lot history through _hist.SID.
		/// </summary>
		public void SetComponent()
		{
			checkExist( CHK.Exist );
			if( this.getCurrentStatus() == eSTATUS.Terminate || this.getCurrentStatus() == eSTATUS.Hold || this.getCurrentStatus() == eSTATUS.Error )
				_query.ExceptionHandler( "T-WRN-00064", new Exception( "xMMSLot::SetComponent" ), MLot );

			writeDefault();
			_hist.BridgeHist( this );
			
			_hist.Activity = "MMSSetComponent";
			
			addLotSql( DbAct.Update );
			addHistSql();
			
			xRecord _record;
			xTable _temp;
			foreach( DataRowView drv in _mo.compinfo )
			{
				_record = new xRecord( drv, _query );
				_record.WriteSid( "MMS_COMP_SID" );
				_record.WriteUpdateTime( TransactionTime );
				_record.WriteUserID( UserID );
				_record[ "STATUS" ] = "Normal";
				_record[ "CREATEMLOT" ] = MLot;
				_record[ "CURRENTMLOT" ] = MLot;
				_record[ "CREATETIME" ] = TransactionTime;
				addSql( _record.GetInsertSql( "MES_MMS_COMP" ) );
				
				_temp  = new xTable( _query );
				_temp.WriteSid( "MMS_COMP_HIST_SID" );
				_temp.WriteUpdateTime( TransactionTime );
				_temp.WriteUserID( UserID );
				_temp[ "COMPONENTID" ] = drv[ "COMPONENTID" ];
				_temp[ "COMPONENTQTY" ] = drv[ "COMPONENTQTY" ];
				// TRANSACTION is a reserved word in SQL Server, so the column name is bracketed
				// there.
				if( _query.DbType == DBTYPE.SqlServer )
					_temp[ "[TRANSACTION]" ] = "Create";
				else
					_temp[ "TRANSACTION" ] = "Create";
				_temp[ "MLOT" ] = MLot;
				_temp[ "OLDMLOT" ] = MLot;
				_temp[ "MMS_HIST_SID" ] = this._hist.SID;
				addSql( _temp.GetInsertSql( "MES_MMS_COMP_HIST" ) );
			}
			
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// For each _mo.compinfo row whose component is stored, updates quantity, current lot, lot
		/// component and lot, and sets STATUS from _mo.transaction through getCompStatus. Rows
		/// whose COMPONENTID is not found are skipped without a report. A component history row
		/// records the move from the previous CURRENTMLOT to the row's MLOT.
		/// </summary>
		public void ModifyComponent()
		{
			checkExist( CHK.Exist );
			writeDefault();
			_hist.BridgeHist( this );
			
			_hist.Activity = "MMSModifyComponent";

			addLotSql( DbAct.Update );
			addHistSql();
			
			xRecord _record;
			xTable _temp;
			DataView temp;
			object oldmlot;
			foreach( DataRowView drv in _mo.compinfo )
			{
				temp = _query.GetMMSComponent( drv[ "COMPONENTID" ] );
				if( temp != null )
				{
					_record = new xRecord( temp[ 0 ], _query );
					_record.WriteUpdateTime( TransactionTime );
					_record.WriteUserID( UserID );
					// Read before CURRENTMLOT is overwritten, so history can show where the
					// component came from.
					oldmlot = _record[ "CURRENTMLOT" ];
					_record[ "COMPONENTQTY" ] = drv[ "COMPONENTQTY" ];
					_record[ "STATUS" ] = getCompStatus( _mo.transaction );
					_record[ "CURRENTMLOT" ] = drv[ "MLOT" ];
					_record[ "LOTCOMPONENT" ] = drv[ "LOTCOMPONENT" ];
					_record[ "LOT" ] = _mo.lot;					
					addSql( _record.GetUpdateSql( "MES_MMS_COMP", "MMS_COMP_SID" ) );
					
					_temp  = new xTable( _query );
					_temp.WriteSid( "MMS_COMP_HIST_SID" );
					_temp.WriteUpdateTime( TransactionTime );
					_temp.WriteUserID( UserID );
					_temp[ "COMPONENTID" ] = drv[ "COMPONENTID" ];
					_temp[ "COMPONENTQTY" ] = drv[ "COMPONENTQTY" ];
					if( _query.DbType == DBTYPE.SqlServer )
						_temp[ "[TRANSACTION]" ] = _mo.transaction;
					else
						_temp[ "TRANSACTION" ] = _mo.transaction;
					_temp[ "MLOT" ] = drv[ "MLOT" ];
					_temp[ "OLDMLOT" ] = oldmlot;
					_temp[ "MMS_HIST_SID" ] = this._hist.SID;
					addSql( _temp.GetInsertSql( "MES_MMS_COMP_HIST" ) );
				}
			}

			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Adds one custom attribute per _mo.compinfo row, and compinfo must carry COMPONENTID,
		/// ATTRIBUTENAME and VALUE columns. For each row, the component must exist (T-WRN-00125)
		/// and must not have the attribute yet (T-WRN-00134), and the attribute instance must exist
		/// (T-WRN-00115) and be active (T-WRN-00133). Each row queues a component update, a
		/// component history entry and a MES_MMS_COMP_ATTR insert, and all rows commit in one
		/// transaction.
		/// </summary>
		public void SetComponentAttribute()
		{
			checkExist( CHK.Exist );
			writeDefault();
			_hist.BridgeHist( this );
			
			_hist.Activity = "MMSSetComponentAttribute";
			
			if( _mo.compinfo == null )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::SetComponentAttribute" ), "COMPONENT" );
			if( !_mo.compinfo.Table.Columns.Contains( "COMPONENTID" ) )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::SetComponentAttribute" ), "COMPONENTID" );
			if( !_mo.compinfo.Table.Columns.Contains( "ATTRIBUTENAME" ) )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::SetComponentAttribute" ), "ATTRIBUTENAME" );
			if( !_mo.compinfo.Table.Columns.Contains( "VALUE" ) )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::SetComponentAttribute" ), "VALUE" );
			
			addLotSql( DbAct.Update );
			addHistSql();

			DataView dvComp;
			DataView dvAttrInst;
			string strComponent;
			string strAttrName;

			for( int i = 0; i < _mo.compinfo.Count; i++ )
			{
				strComponent = Convert.ToString( _mo.compinfo[ i ][ "COMPONENTID" ] );
				strAttrName = Convert.ToString( _mo.compinfo[ i ][ "ATTRIBUTENAME" ] );

				dvComp = _query.GetMMSComponent( _mo.compinfo[ i ][ "COMPONENTID" ] );
				if( dvComp == null )
					_query.ExceptionHandler( "T-WRN-00125", new Exception( "xMMSLot::SetComponentAttribute" ), strComponent );
				if( _query.ChkMMSComponentCustAttrExist( strComponent, strAttrName ) )
					_query.ExceptionHandler( "T-WRN-00134", new Exception( "xMMSLot::SetComponentAttribute" ), strAttrName );
				dvAttrInst = _query.GetMLotAttributeInst( strAttrName );
				if( dvAttrInst == null )
					_query.ExceptionHandler( "T-WRN-00115", new Exception( "xMMSLot::SetComponentAttribute" ), strAttrName );
				if( Convert.ToString( dvAttrInst[ 0 ][ "ACTIVEFLAG" ] ) != "T" )
					_query.ExceptionHandler( "T-WRN-00133", new Exception( "xMMSLot::SetComponentAttribute" ), strAttrName );
				xTable _temp = new xTable( _mo, TransactionTime, _query );
				addSql( _temp.GetUpdateSql( "MES_MMS_COMP", "COMPONENTID", strComponent ) );

				// _mo is passed to xMMSCompHist on the next line with componentid and componentqty
				// set to the current row's component; these values remain in _mo after the loop.
				_mo.componentid = strComponent;
				_mo.componentqty = Convert.ToDouble( dvComp[ 0 ][ "COMPONENTQTY" ] );

				xMMSCompHist compHist = new xMMSCompHist( _mo, TransactionTime, _query );
				compHist[ "ATTRIBUTETYPE" ] = ATTRIBUTE_TYPE.CUST.ToString();
				compHist[ "ATTRIBUTENAME" ] = strAttrName;
				compHist[ "NEWVALUE" ] = Convert.ToString( _mo.compinfo[ i ][ "VALUE" ] );
				addSql( compHist.WriteDefault( this._hist.SID, _mo.mlot, "MMSSetComponentAttribute" ) );
				
				xRec _record = new xRec();
				_record[ "MMS_COMP_ATTR_SID" ] = _query.GetStoreProc( STORE_PROC.SID );
				_record[ "MMS_COMP_SID" ] = dvComp[ 0 ][ "MMS_COMP_SID" ];
				_record[ "COMPONENTID" ] = strComponent;
				_record[ "MMS_ATTR_INST_SID" ] = dvAttrInst[ 0 ][ "MMS_ATTR_INST_SID" ];
				_record[ "ATTRIBUTENAME" ] = strAttrName;
				_record[ "VALUE" ] = _mo.compinfo[ i ][ "VALUE" ];
				_record[ "USERID" ] = _mo.userid;
				_record[ "UPDATETIME"] = TransactionTime ;
				addSql( _record.GetInsertSql( "MES_MMS_COMP_ATTR" ) );
			}

			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Uses the same column checks as SetComponentAttribute. With attrtype SYS, the attribute
		/// must be a column of the component row and is updated in MES_MMS_COMP. Otherwise the
		/// component must already carry the custom attribute, whose MES_MMS_COMP_ATTR row is
		/// updated by MMS_COMP_ATTR_SID. The old value from either source goes into the component
		/// history.
		/// </summary>
		public void ModifyComponentAttribute()
		{
			checkExist( CHK.Exist );
			writeDefault();
			_hist.BridgeHist( this );
			
			_hist.Activity = "MMSModifyComponentAttribute";
			
			if( _mo.compinfo == null )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::ModifyComponentAttribute" ), "COMPONENT" );
			if( !_mo.compinfo.Table.Columns.Contains( "COMPONENTID" ) )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::ModifyComponentAttribute" ), "COMPONENTID" );
			if( !_mo.compinfo.Table.Columns.Contains( "ATTRIBUTENAME" ) )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::ModifyComponentAttribute" ), "ATTRIBUTENAME" );
			if( !_mo.compinfo.Table.Columns.Contains( "VALUE" ) )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::ModifyComponentAttribute" ), "VALUE" );
			
			addLotSql( DbAct.Update );
			addHistSql();

			DataView dvComp;
			DataView dvAttrInst;
			DataView dvCompCust;
			DataTable dt;
			string strComponent;
			string strAttrName;

			for( int i = 0; i < _mo.compinfo.Count; i++ )
			{
				strComponent = Convert.ToString( _mo.compinfo[ i ][ "COMPONENTID" ] );
				strAttrName = Convert.ToString( _mo.compinfo[ i ][ "ATTRIBUTENAME" ] );

				dvComp = _query.GetMMSComponent( _mo.compinfo[ i ][ "COMPONENTID" ] );
				dvAttrInst = _query.GetMLotAttributeInst( strAttrName );
				dvCompCust = _query.GetMMSComponentAllCustAttr( strComponent );

				if( dvComp == null )
					_query.ExceptionHandler( "T-WRN-00125", new Exception( "xMMSLot::ModifyComponentAttribute" ), strComponent );

				if( _mo.attrtype == "SYS" )
				{
					dt = dvComp.Table;
					if( !dt.Columns.Contains( strAttrName ) )
						_query.ExceptionHandler( "T-WRN-00115", new Exception( "xMMSLot::ModifyComponentAttribute" ), strAttrName );
				}
				else
				{		
					if( !_query.ChkMMSComponentCustAttrExist( strComponent, strAttrName ) )
						_query.ExceptionHandler( "T-WRN-00115", new Exception( "xMMSLot::ModifyComponentAttribute" ), strAttrName );	
					if( dvCompCust == null )
						_query.ExceptionHandler( "T-WRN-00115", new Exception( "xMMSLot::ModifyComponentAttribute" ), strAttrName );
					// The template is then formatted with the quoted name, e.g.
					// ATTRIBUTENAME='A''B' for A'B, so the first remaining row is the attribute
					// being changed.
					dvCompCust.RowFilter = "ATTRIBUTENAME='{0}'";
					dvCompCust.RowFilter = string.Format( dvCompCust.RowFilter, quote( strAttrName ) );
					if( dvCompCust.Count == 0 )
						_query.ExceptionHandler( "T-WRN-00115", new Exception( "xMMSLot::SetComponentAttribute" ), strAttrName );
				}

				xTable _temp = new xTable( _mo, TransactionTime, _query );
				addSql( _temp.GetUpdateSql( "MES_MMS_COMP", "COMPONENTID", strComponent ) );

				_mo.componentid = strComponent;
				_mo.componentqty = Convert.ToDouble( dvComp[ 0 ][ "COMPONENTQTY" ] );


				xMMSCompHist compHist = new xMMSCompHist( _mo, TransactionTime, _query );
				compHist[ "ATTRIBUTETYPE" ] = _mo.attrtype;
				compHist[ "ATTRIBUTENAME" ] = strAttrName;
				if( _mo.attrtype == "SYS" )
					compHist[ "OLDVALUE" ] = Convert.ToString( dvComp[ 0 ][ strAttrName ] );
				else
					compHist[ "OLDVALUE" ] = Convert.ToString( dvCompCust[ 0 ][ "VALUE" ] );
				compHist[ "NEWVALUE" ] = Convert.ToString( _mo.compinfo[ i ][ "VALUE" ] );
				addSql( compHist.WriteDefault( this._hist.SID, _mo.mlot, "MMSModifyComponentAttribute" ) );
				
				xRec _record = new xRec();
				_record[ ( _mo.attrtype == "SYS" ) ? strAttrName : "VALUE" ] = Convert.ToString( _mo.compinfo[ i ][ "VALUE" ] );
				_record[ "USERID" ] = _mo.userid;
				_record[ "UPDATETIME"] = TransactionTime ;
				addSql( ( _mo.attrtype == "SYS" ) ? _record.GetUpdateSql( "MES_MMS_COMP", "COMPONENTID", strComponent ) : _record.GetUpdateSql( "MES_MMS_COMP_ATTR", "MMS_COMP_ATTR_SID", dvCompCust[ 0 ][ "MMS_COMP_ATTR_SID" ] ) );
			}

			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Adds _mo.mmsqty to QUANTITY for Scrap and Bonus alike: 50 plus 5 gives 55 with activity
		/// MMSBonus, 50 plus -5 gives 45 with MMSScrap, and zero counts as a bonus. handleEmpty
		/// then checks the new quantity against ENDQTY.
		/// </summary>
		public void SetQuantity()
		{
			checkExist( CHK.Exist );
			if( this.getCurrentStatus() == eSTATUS.Terminate || this.getCurrentStatus() == eSTATUS.Hold || this.getCurrentStatus() == eSTATUS.Error )
				_query.ExceptionHandler( "T-WRN-00064", new Exception( "xMMSLot::SetQuantity" ), MLot );

			writeDefault();
			_hist.BridgeHist( this );

			double oldqty = Convert.ToDouble( this[ "QUANTITY" ] );
			double newqty = oldqty + _mo.mmsqty;
			this[ "QUANTITY" ] = newqty;

			_hist.Activity = ( _mo.mmsqty >= 0 ) ? "MMSBonus" : "MMSScrap";
			_hist[ "OLDQTY" ] = oldqty;
			_hist[ "NEWQTY" ] = newqty;

			handleEmpty();

			addLotSql( DbAct.Update );
			addHistSql();

			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Active or Used lots become Hold.
		/// </summary>
		public void Hold()
		{
			checkExist( CHK.Exist );
			if( this.getCurrentStatus() == eSTATUS.Terminate || this.getCurrentStatus() == eSTATUS.Hold || this.getCurrentStatus() == eSTATUS.Error )
				_query.ExceptionHandler( "T-WRN-00064", new Exception( "xMMSLot::Hold" ), MLot );

			writeDefault();
			_hist.BridgeHist( this );
			this.Status = "Hold";

			_hist.Activity = "MMSHold";

			addLotSql( DbAct.Update );
			addHistSql();

			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Only a lot in Hold is accepted, and it goes back to Active.
		/// </summary>
		public void Release()
		{
			checkExist( CHK.Exist );
			if( this.getCurrentStatus() != eSTATUS.Hold )
				_query.ExceptionHandler( "T-WRN-00157", new Exception( "xMMSLot::Release" ), MLot );

			writeDefault();
			_hist.BridgeHist( this );
			this.Status = "Active";

			_hist.Activity = "MMSRelease";

			addLotSql( DbAct.Update );
			addHistSql();

			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Removes _mo.mmssplitqty from the parent and commits it: 100 split by 40 leaves 60, and a
		/// split larger than the quantity is reported as T-ERR-00002. The material must exist with
		/// at least one row, and the lot status is not checked here.
		/// </summary>
		public void ParentSplit()
		{
			checkExist( CHK.Exist );
			writeDefault();
			_hist.BridgeHist( this );

			double qty2prt;
			string prtstate;
			string sid = Convert.ToString( _hist[ "MMS_HIST_SID" ] );

			if( Convert.ToDouble( this[ "QUANTITY" ] ) - Convert.ToDouble( _mo.mmssplitqty ) < 0 )
				_query.ExceptionHandler( "T-ERR-00002", new Exception( "xMMSLot::ParentSplit" ), Convert.ToString( this[ "MLOT" ] ) );
		
			DataView dv = _query.GetMMSMaterial( Convert.ToString( this[ "MATERIALNO" ] ) );
			if( dv == null )
				_query.ExceptionHandler( "T-WRN-00135", new Exception( "xMMSLot::ParentSplit" ), MLot );
			if( dv.Count == 0 )
				_query.ExceptionHandler( "T-WRN-00135", new Exception( "xMMSLot::ParentSplit" ), MLot );

			qty2prt = Convert.ToDouble( this[ "QUANTITY" ] ) - Convert.ToDouble( _mo.mmssplitqty );
			prtstate = this.Status;

			_hist.Activity = "MMSSplit";

			_hist[ "OLDQTY" ] = this[ "QUANTITY" ];
			_hist[ "NEWQTY" ] = qty2prt;

			this[ "QUANTITY" ]		= qty2prt;
	
			addLotSql( DbAct.Update );
			addHistSql();
			
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Creates the new lot _mo.splitlot on the copied parent row; _mlot is switched first so
		/// checkExist verifies that the new name is free. The lot takes a fresh SID, the split
		/// quantity as QUANTITY and CREATEQTY, and the parent's stored STATUS, and it keeps
		/// UPDATETIME and USERID as ParentSplit stamped them, since writeDefault is not called. The
		/// insert resets TAG to 1.
		/// </summary>
		public void ChildSplit()
		{
			string parent = this._mlot;
			this._mlot = _mo.splitlot;
			checkExist( CHK.NotExist );
			// Read after ParentSplit committed, so it reflects the parent's reduced quantity and
			// its current MMS_HIST_SID, which the split link row uses.
			DataView dvatt = _query.GetMLotSysAttr( parent );
			this[ "MMS_MLOT_SID" ] = _query.GetStoreProc( STORE_PROC.SID );
			this[ "MLOT" ] = _mo.splitlot;
			this[ "QUANTITY" ] = _mo.mmssplitqty;
			this[ "CREATEQTY" ] = _mo.mmssplitqty;
			this.Status = Convert.ToString( dvatt[ 0 ][ "STATUS" ] );
			
			_hist.BridgeHist( this );

			_hist.Activity = "MMSSplit";

			_hist[ "OLDQTY" ] = 0;
			_hist[ "NEWQTY" ] = _mo.mmssplitqty;

			addLotSql( DbAct.Insert );
			addHistSql();
			
			DataView dvCustAttr = _query.GetMLotCustAttr( parent );
					
			if( dvCustAttr != null )
			{
				for( int i = 0; i < dvCustAttr.Count; i++ )
				{
					xRecord _record = new xRecord( dvCustAttr[ i ], _query );
					_record.WriteSid( "MMS_ATTR_SID" );
					_record.WriteUpdateTime( Convert.ToString( _hist[ "TRANSACTIONTIME" ] ) );
					_record[ "MMS_MLOT_SID" ] = this[ "MMS_MLOT_SID" ];
					_record[ "USERID" ] = this[ "USERID" ];
					// The parent's custom attributes are copied with new SIDs under the child's
					// MMS_MLOT_SID, with ATTRIBUTENAME dropped before the insert.
					_record.RemoveItem( "ATTRIBUTENAME" );
					addSql( _record.GetInsertSql( "MES_MMS_ATTR" ) );
				}
			}

			xTable _temp = new xTable( _query );
			_temp.WriteSid( "MMS_SPLIT_SID" );
			_temp.WriteUpdateTime( TransactionTime );
			_temp.WriteUserID( UserID );
			_temp[ "MMS_HIST_M_SID" ] = dvatt[ 0 ][ "MMS_HIST_SID" ];
			_temp[ "MMS_HIST_S_SID" ] = _hist[ "MMS_HIST_SID" ];
			_temp[ "PARENTLOT" ] = parent;
			_temp[ "SUBLOT" ] = this[ "MLOT" ];
			_temp[ "SPLITQTY" ] = _mo.mmssplitqty;
			this.addSql( _temp.GetInsertSql( "MES_MMS_SPLIT" ) );

			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// _mo.sublotinfo must have MLOT and TAG columns with a value in every row, and an empty
		/// cell is reported with its row index. Each sublot must exist and have a non-negative
		/// quantity, and the parent's QUANTITY grows by their sum, e.g. 10 plus sublots of 3 and
		/// 4.5 gives 17.5. Only the parent is written here; the sublots are emptied later by
		/// ChildMerge, and their statuses are not checked.
		/// </summary>
		public void ParentMerge()
		{
			DataView temp;
			double qty = 0.0;

			checkExist( CHK.Exist );
			if( _mo.sublotinfo == null )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::ParentMerge" ), "SUBLOTINFO" );
			if( !_mo.sublotinfo.Table.Columns.Contains( "MLOT" ) )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::ParentMerge" ), "MLOT" );
			if( !_mo.sublotinfo.Table.Columns.Contains( "TAG" ) )
				_query.ExceptionHandler( "Argument : {0} is required!", new Exception( "xMMSLot::ParentMerge" ), "TAG" );
			
			for( int i = 0; i < _mo.sublotinfo.Count; i++ )
			{
				for( int j = 0; j < _mo.sublotinfo.Table.Columns.Count; j++ )
				{
					// Only MLOT and TAG are required; DBNull counts as empty through
					// Convert.ToString, and empty values in other columns are allowed.
					if( Convert.ToString( _mo.sublotinfo[ i ][ j ] ).Length == 0 )
						if( _mo.sublotinfo.Table.Columns[ j ].ColumnName == "MLOT" || _mo.sublotinfo.Table.Columns[ j ].ColumnName == "TAG" )
							_query.ExceptionHandler( "Row {1} : Field {0} is required!", new Exception( "xMMSLot::ParentMerge" ), Convert.ToString( i ), _mo.sublotinfo.Table.Columns[ j ].ToString() );
				}
			}

			for( int i = 0; i < _mo.sublotinfo.Count; i++ )
			{
				temp = _query.GetMLotSysAttr( _mo.sublotinfo[ i ][ "MLOT" ] );
				if( temp == null )
					_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::ParentMerge" ), Convert.ToString( _mo.sublotinfo[ i ][ "MLOT" ] ) );
				if( Convert.ToDouble( temp[ 0 ][ "QUANTITY" ] ) < 0 )
					_query.ExceptionHandler( "T-ERR-00002", new Exception( "xMMSLot::ParentMerge" ), Convert.ToString( _mo.sublotinfo[ i ][ "MLOT" ] ) );
				qty += Convert.ToDouble( temp[ 0 ][ "QUANTITY" ] );
			}
			
			writeDefault();
			_hist.BridgeHist( this );

			_hist.Activity = "MMSMerge";

			_hist[ "NEWQTY" ] = Convert.ToDouble( this[ "QUANTITY" ] ) + qty;
			this[ "QUANTITY" ] = Convert.ToDouble( this[ "QUANTITY" ] ) + qty;

			addLotSql( DbAct.Update );
			addHistSql();

			_query.DoTrans( getSql() );
		}
	
		/// <summary>
		/// Sets _mo.tag to the caller's sublot row, so checkExist compares TAGs and addLotSql
		/// writes the new TAG back into it; _mo.tag stays set afterward, so the _terminate that
		/// follows does the same. The sublot quantity goes to zero, and a MES_MMS_MERGE row records
		/// the moved quantity, the parent lot and both history SIDs. After the transaction the
		/// batch is cleared, so a following _terminate sends only its own statements. Always
		/// returns true.
		/// </summary>
		public bool ChildMerge( string p_mlot,DataRowView tag, string p_histsid )
		{
			_mo.tag = tag;
			checkExist( CHK.Exist );
			writeDefault();
			_hist.BridgeHist( this );

			_hist.Activity = "MMSMerge";

			_hist[ "NEWQTY" ] = 0;
			
			double qty = Convert.ToDouble( this[ "QUANTITY" ] );
						
			this[ "QUANTITY" ] = 0;

			xTable _temp = new xTable( _mo, TransactionTime, _query );
			_temp[ "MMS_MERGE_SID" ] = _query.GetStoreProc( STORE_PROC.SID );
			_temp[ "MMS_HIST_M_SID" ] = p_histsid;
			_temp[ "MMS_HIST_S_SID" ] = this[ "MMS_HIST_SID" ];
			_temp[ "PARENTLOT" ] = p_mlot;
			_temp[ "SUBLOT" ] = this.MLot;
			_temp[ "MERGEQTY" ] = qty;
		
			addLotSql( DbAct.Update );
			addHistSql();
			addSql( _temp.GetInsertSql( "MES_MMS_MERGE" ) );

			_query.DoTrans( getSql() );

			_sqls.Clear();

			return true;
		}

		/// <summary>
		/// Appends a line with the current time to the file at _mo.path. It then hands the lot row,
		/// history, comments, split, merge, components and component history to
		/// xMISC.GetArchiveSqls, each with its table name and key column, the open writer and one
		/// shared statement list. The file is closed whether or not this succeeds.
		/// </summary>
		public void Archive()
		{
			TextWriter tw = null;
			ArrayList sqllist = new ArrayList();
			checkExist( CHK.Exist );
			try
			{
				tw = File.AppendText( _mo.path );
				xMISC _misc = new xMISC( _mo, _query );
				string s = String.Format( "--{0}", DateTime.Now.ToLongTimeString() );
				tw.WriteLine( s );
				
				DataView dv = _query.GetMLotSysAttr( MLot );
				_misc.GetArchiveSqls( dv, "MES_MMS_MLOT", "MMS_MLOT_SID", tw, ref sqllist, true );
				dv = _query.GetMLotHist( MLot );
				_misc.GetArchiveSqls( dv, "MES_MMS_HIST", "MMS_MLOT_SID", tw, ref sqllist, false );
				dv = _query.GetMLotAllComment( MLot );
				_misc.GetArchiveSqls( dv, "MES_MMS_COMM", "MMS_COMM_SID", tw, ref sqllist, true );
				dv = _query.GetMLotSplit( MLot );
				_misc.GetArchiveSqls( dv, "MES_MMS_SPLIT", "SUBLOT", tw, ref sqllist, false );
				dv = _query.GetMLotMerge( MLot );
				_misc.GetArchiveSqls( dv, "MES_MMS_MERGE", "SUBLOT", tw, ref sqllist, false );
				dv = _query.GetMLotAllComponent( MLot );
				_misc.GetArchiveSqls( dv, "MES_MMS_COMP", "CURRENTMLOT", tw, ref sqllist, false );
				dv = _query.GetMLotCompHist( MLot );
				_misc.GetArchiveSqls( dv, "MES_MMS_COMP_HIST", "MLOT", tw, ref sqllist, false );
			}
			catch( Exception ex )
			{
				throw ex;
			}
			finally
			{
				if( tw != null )
					tw.Close();
			}

			// The archive list replaces the batch, so no lot update or history statement from this
			// class is sent, and anything queued earlier on this object is dropped.
			_sqls = sqllist;
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Stores _mo.location in LOCATION, with activity Load.
		/// </summary>
		public void Load()
		{
			checkExist( CHK.Exist );
			
			writeDefault();
			_hist.BridgeHist( this );
			
			this[ "LOCATION" ] = _mo.location;

			_hist.Activity = "Load";
			
			addLotSql( DbAct.Update );
			addHistSql();
			
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// LOCATION becomes empty, with activity UnLoad.
		/// </summary>
		public void UnLoad()
		{
			checkExist( CHK.Exist );			
			writeDefault();
			_hist.BridgeHist( this );
			
			this[ "LOCATION" ] = "";
			
			_hist.Activity = "UnLoad";

			addLotSql( DbAct.Update );
			addHistSql();
			
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Attaches lot _mo.mlot to _mo.equipment. The lot must exist, must not already be on that
		/// equipment (T-ERR-00001), and the equipment must exist (T-WRN-00051). A MES_EQP_MLOT link
		/// row is inserted, and this lot's LOCATION is set to the equipment name and its STATUS to
		/// Used.
		/// </summary>
		public void AddMLot()
		{
			checkExist( CHK.Exist );

			DataView mlot = _query.GetMLotSysAttr( _mo.mlot );
			if( mlot == null )
				_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::AddMLot" ), _mo.mlot );
			if( mlot.Count == 0 )
				_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::AddMLot" ), _mo.mlot );

			DataView temp = _query.GetEqpMLotExist( _mo.equipment, _mo.mlot );
			if( temp != null )
				_query.ExceptionHandler( "T-ERR-00001", new Exception( "xMMSLot::AddMLot" ), _mo.mlot );

			DataView dv = _query.GetEqpSysAttr( _mo.equipment );
			if( dv == null )
				_query.ExceptionHandler( "T-WRN-00051", new Exception( "xMMSLot::AddMLot" ), _mo.equipment );

			xRec _record = new xRec();
			_record[ "EQP_MLOT_SID" ] =_query.GetStoreProc( STORE_PROC.SID );
			_record[ "EQP_EQP_SID" ] = dv[ 0 ][ "EQP_EQP_SID" ].ToString();
			_record[ "MMS_MLOT_SID" ] = this[ "MMS_MLOT_SID" ];
			_record[ "EQUIPMENT" ] = _mo.equipment;
			_record[ "MLOT" ] = _mo.mlot;
			_record[ "USERID" ] = _mo.userid;
			_record[ "UPDATETIME" ] = _query.GetStoreProc( STORE_PROC.TIMESTAMP );
			addSql( _record.GetInsertSql( "MES_EQP_MLOT" ) );
			
			this[ "LOCATION" ] = _mo.equipment;
			this[ "STATUS" ] = "Used";
			
			writeDefault();
			_hist.BridgeHist( this );
			
			_hist.Activity = "AddMLot";
			_hist[ "EQUIPMENT" ] = _mo.equipment;

			addHistSql();
			addLotSql( DbAct.Update );
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Requires an existing link between _mo.equipment and _mo.mlot, deletes it and clears
		/// LOCATION. STATUS goes back to Active unless it reads terminated in any letter case.
		/// </summary>
		public void RemoveMLot()
		{
			checkExist( CHK.Exist );

			DataView dv = _query.GetEqpMLotCond( _mo.equipment, _mo.mlot );
			if( dv == null )
				_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::RemoveMLot" ), _mo.mlot );
			if( dv.Count == 0 )
				_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::RemoveMLot" ), _mo.mlot );

			writeDefault();
			_hist.BridgeHist( this );
			
			_hist.Activity = "RemoveMLot";
			
			this[ "LOCATION" ] = "";
			if( Convert.ToString( this[ "STATUS" ]).ToUpper() != "terminated".ToUpper() )
				this[ "STATUS" ] = "Active";
			
			string strSql = "DELETE FROM MES_EQP_MLOT WHERE MLOT = '{0}' AND EQUIPMENT = '{1}'";
			strSql = string.Format( strSql, quote( _mo.mlot ), quote( _mo.equipment ) );
			
			addSql( strSql );
			addLotSql( DbAct.Update );
			addHistSql();
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Works like AddMLot, but for a sub-equipment. The row for _mo.mlot replaces the current
		/// one, the lot must be on neither the equipment nor that sub-equipment, and the
		/// sub-equipment must exist (T-WRN-00130). A MES_EQP_SUBEQP_MLOT link row is inserted, and
		/// the lot becomes Used at the equipment.
		/// </summary>
		public void SubEqpAddMLot()
		{
			checkExist( CHK.Exist );
			
			DataView mlot = _query.GetMLotSysAttr( _mo.mlot );
			if( mlot == null )
				_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::SubEqpAddMLot" ), _mo.mlot );
			if( mlot.Count == 0 )
				_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::SubEqpAddMLot" ), _mo.mlot );

			this.SetDrv( mlot[ 0 ] );

			DataView temp = _query.GetEqpMLotExist( _mo.equipment, _mo.mlot );
			if( temp != null )
				_query.ExceptionHandler( "T-ERR-00001", new Exception( "xMMSLot::AddMLot" ), _mo.mlot );

			temp = _query.GetSubEqpMLotExist( _mo.equipment, _mo.subeqp, _mo.mlot );
			if( temp != null )
				_query.ExceptionHandler( "T-ERR-00001", new Exception( "xMMSLot::SubEqpAddMLot" ), _mo.mlot );

			DataView dv = _query.GetSubEQPSysAttr( _mo.equipment, _mo.subeqp );
			if( dv == null )
				_query.ExceptionHandler( "T-WRN-00130", new Exception( "xMMSLot::SubEqpAddMLot" ), _mo.equipment, _mo.subeqp );

			xRec _record = new xRec();
			_record[ "EQP_SUBEQP_MLOT_SID" ] = _query.GetStoreProc( STORE_PROC.SID );
			_record[ "EQP_EQP_SID" ] = dv[ 0 ][ "EQP_EQP_SID" ].ToString();
			_record[ "EQP_SUBEQP_SID" ] = dv[ 0 ][ "EQP_SUBEQP_SID" ].ToString();
			_record[ "MMS_MLOT_SID" ] = this[ "MMS_MLOT_SID" ];
			_record[ "EQUIPMENT" ] = _mo.equipment;
			_record[ "SUBEQP" ] = _mo.subeqp;
			_record[ "MLOT" ] = _mo.mlot;
			_record[ "USERID" ] = _mo.userid;
			_record[ "UPDATETIME" ] = _query.GetStoreProc( STORE_PROC.TIMESTAMP );
			addSql( _record.GetInsertSql( "MES_EQP_SUBEQP_MLOT" ) );
			
			this[ "LOCATION" ] = _mo.equipment;
			this[ "STATUS" ] = "Used";

			writeDefault();
			_hist.BridgeHist( this );
			
			_hist.Activity = "SubEqpAddMLot";

			addHistSql();
			addLotSql( DbAct.Update );
			_query.DoTrans( getSql() );
		}

		/// <summary>
		/// Deletes the sub-equipment link and clears LOCATION. STATUS is set to Active whatever it
		/// was before, unlike RemoveMLot, which keeps a terminated status.
		/// </summary>
		public void SubEqpRemoveMLot()
		{
			checkExist( CHK.Exist );

			DataView dv = _query.GetSubEqpMLotExist( _mo.equipment, _mo.subeqp, _mo.mlot );
			if( dv == null )
				_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::SubEqpRemoveMLot" ), _mo.mlot );
			if( dv.Count == 0 )
				_query.ExceptionHandler( "T-WRN-00063", new Exception( "xMMSLot::SubEqpRemoveMLot" ), _mo.mlot );

			writeDefault();
			_hist.BridgeHist( this );
			
			_hist.Activity = "SubEqpRemoveMLot";

			this[ "LOCATION" ] = "";
			this[ "STATUS" ] = "Active";
			
			string strSql = "DELETE FROM MES_EQP_SUBEQP_MLOT WHERE MLOT = '{0}' AND EQUIPMENT = '{1}'  AND SUBEQP = '{2}'";
			strSql = string.Format( strSql, quote( _mo.mlot ), quote( _mo.equipment ), quote( _mo.subeqp ) );
			
			addSql( strSql );
			addLotSql( DbAct.Update );
			addHistSql();
			_query.DoTrans( getSql() );
		}
		
		/// <summary>
		/// Writes only a lot update, which raises TAG, and a history entry whose activity is
		/// _mo.transaction, or MMSAddComment when that is null or empty.
		/// </summary>
		public void AddComment()
		{
			checkExist( CHK.Exist );

			writeDefault();
			_hist.BridgeHist( this );
			
			string trans = ( ( _mo.transaction == null || _mo.transaction == "" ) ? "MMSAddComment" : _mo.transaction );
			_hist.Activity = trans;

			addLotSql( DbAct.Update );
			addHistSql();
			
			_query.DoTrans( getSql() );
		}
	}
}
