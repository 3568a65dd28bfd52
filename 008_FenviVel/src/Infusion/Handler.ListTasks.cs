using System;
using System.Collections.Generic;


namespace FenviVel.Infusion
{
	public partial class Handler
	{

		public static void ProcessListTasks( ListTask[] infusionListTasks, string host, string key )
		{

			for( int i = 0; i < infusionListTasks.Length; i++)
			{

				ListTask infusionListTask = infusionListTasks[i];
				string log ="infusionListTask " + infusionListTask.ID;
				ListTaskResponse response = new ListTaskResponse();
				response.id = infusionListTask.ID;
				response.type = infusionListTask.Type;
				// Only the first response of a task carries first; later pages are built fresh
				// without it.
				response.first = true;
				dynamic connection = null;
				try
				{

					
					log += "\r\nConnecting";
					connection = Connect( infusionListTask, log );



					log += "\r\nOpening DB: "+ infusionListTask.Database;
					if( 1 != connection.Open( infusionListTask.Database, "a_database_get" ) )
					{
						connection.Close( "a_database_get" );
						throw new Exception("Unable to open database - " + connection.LASTERROR + ": " + connection.LASTERRORMESSAGE );
					}


					log += "\r\nSelecting DB";
					if( 1 != connection.Select( "a_database_get" ) )
					{
						throw new Exception("Unable to select database - " + connection.LASTERROR+ ": " + connection.LASTERRORMESSAGE );
					}


					if( "" != infusionListTask.Locate )
					{

						log += "\r\nSetting locate: " + infusionListTask.Locate;
						if( 1 != connection.Locate( infusionListTask.Locate ) )
						{
							throw new Exception("Unable to set locate - " + connection.LASTERROR + ": " + connection.LASTERRORMESSAGE );
						}

					}


					if( "" != infusionListTask.Filter )
					{

						log += "\r\nSetting filter: " + infusionListTask.Filter;
						if(1 != connection.setfilter( infusionListTask.Filter ) )
						{
							throw new Exception("Unable to set filter '"+infusionListTask.Filter+"' - " + connection.LASTERROR + ": " + connection.LASTERRORMESSAGE );
						}

					}


					if( "" != infusionListTask.Order )
					{

						log += "\r\nSetting order: "+infusionListTask.Order;
						if(1 != connection.setorder( infusionListTask.Order ))
						{
							throw new Exception("Unable to set order - " + connection.LASTERROR+ ": " + connection.LASTERRORMESSAGE );
						}
						
					}



					
					// Iteration starts from this initial count; it is recalculated after each
					// reconnect from the records the new filter matches.
					int reccnt = connection.Reccount();
					log += "\r\nFound "+reccnt+" records";
					List<string[]> rows = new List<string[]>();
					if( reccnt > 0 )
					{



						//GOTOP  TO START THE RECORDS
						connection.gotop();

						//CALCULATE SPLIT EVERY X RECORD
						int recordsRead = 0;
						// The first response field is the pagination key: its last value read
						// bounds the next page, and rows with that value already sent are skipped.
						string split = infusionListTask.ResponseFields[0]; //ALWAYS THE FIRST COLUMN! MUST BE SORTED

						log += "\r\nSplitting by " + split;

						string value = "";
						string type = "";
						int sameCount = 0;

						//READ ALL THE RECORDS
						for( int index = 0; index < reccnt; index++ )
						{

							//RECORD
							string[] rowFields = new string[ infusionListTask.ResponseFields.Length ];

							for( int fieldIndex = 0; fieldIndex < infusionListTask.ResponseFields.Length; fieldIndex++ )
							{

								try
								{

									rowFields[ fieldIndex ] = connection.Get( "a_database_get." + infusionListTask.ResponseFields[ fieldIndex ] ).ToString();

									if( fieldIndex == 0 )
									{
										sameCount = ( rowFields[ fieldIndex ] == value ) ? sameCount + 1 : 1;
										value = rowFields[ fieldIndex ];
										type = connection.Get( "a_database_get." + infusionListTask.ResponseFields[ fieldIndex ] ).GetType().ToString();
									}

								}
								catch( ArgumentException )
								{
									rowFields[ fieldIndex ] = "";
								}

							}
							rows.Add( rowFields ); // RECORD
							recordsRead++;

							connection.Skip( "a_database_get" );

							//IF NOT THE LAST RECORD THEN SMAILL BATCH ENCOUNTERED THE SEND DATA TO BROKER
							if( ( infusionListTask.Paginate > 0 && recordsRead >= infusionListTask.Paginate ) || index == reccnt - 1 )
							{
								response.rows = rows.ToArray();
								if( index == reccnt - 1 )
								{
									response.last = true;
								}
								Poller.SendResponse( infusionListTask, response, host, key );
								// After the final record nothing is reset, so the last response
								// keeps its rows and last flag.
								if( index < reccnt - 1 )
								{
									response = new ListTaskResponse();
									response.id = infusionListTask.ID;
									response.type = infusionListTask.Type;
									rows.Clear();
									recordsRead = 0;

									//SPLIT
									if( infusionListTask.Paginate > 0 )
									{

										// After each full page the connection is torn down and
										// rebuilt, and the next page is selected by filtering for
										// first-column values not less than the last one sent, so
										// the order must sort by that column first.
										log += "\r\nSplit value " + value;
										connection.Close( "a_database_get" );
										connection.Logout();
										connection.Destroy();
										connection = Connect( infusionListTask, log );
										connection.Open( infusionListTask.Database, "a_database_get" );
										connection.Select( "a_database_get" );
										if( "" != infusionListTask.Locate )
										{
											connection.Locate( infusionListTask.Locate );
										}
										connection.setorder( infusionListTask.Order );

										//FILTER HAS TO BE ADJUSTED WITH THE SPLIT VALUE!
										//ASSUME FIRST FIELD IN ORDER STATEMENT IS THE SPLIT FIELD
										string filter = infusionListTask.Filter;
										// The original filter is kept and the key bound is ANDed
										// onto it, so each page still honours the requested
										// filter.
										if( "" != filter )
										{
											filter += " AND ";
										}
										// Int32 keys are compared bare; any other type is wrapped
										// in square brackets as a string literal.
										if( "System.Int32" == type )
										{
											filter += split + ">=" + value.Trim() ?? "";
										}
										else
										{
											filter += split + ">=[" + value.Trim() + "]";
										}

										log += "\r\nSetting filter: " + filter;
										if(1 != connection.setfilter( filter ) )
										{
											throw new Exception("Unable to set filter - " + connection.LASTERROR + ": " + connection.LASTERRORMESSAGE );
										}

										reccnt = index + 1 + connection.Reccount() - sameCount;
										connection.gotop();
										for( int s = 0; s < sameCount; s++ )
										{
											connection.Skip( "a_database_get" );
										}

									}
								}
							}

						} // RECORDS


					}
					else
					{

						response.rows = rows.ToArray();
						response.last = true;
						Poller.SendResponse( infusionListTask, response, host, key );

					}


				}
				catch( Exception e)
				{

					log += "\r\n" + e.ToString();
					response.error = e.ToString();
					Poller.SendResponse( infusionListTask, response, host, key );

				}
				finally
				{
					
					// Connect may throw before assignment, leaving connection null, so cleanup is
					// skipped then.
					if( connection != null )
					{
						log += "\r\nClosing DB";
						connection.Close( "a_database_get" );
						log += "\r\nLogging out";
						connection.Logout();
						log += "\r\nDestroying";
						connection.Destroy();
					}

				}

				Logger.Log( log );

			}
		}
	}
}
