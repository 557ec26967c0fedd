using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Diagnostics;
using System.Messaging;
using System.Threading;

using Ralvaria.Utilities;
using static Ralvaria.Utilities.Logging;

/// <summary>
/// A class that loads messages from an MSMQ queue and serializes them, as well as sending the results back.
/// </summary>

namespace Ralvaria.MessageQueue
{
	public abstract class QueuedService : IDisposable
	{
		protected enum MessageProcessingResult { Success, Retry, Failed }

		#region Class Variables

		private bool _initialized = false;
		private bool _canRead;
		private bool _canWrite;
		private bool _started = false;
		private bool _multipleProcessing = false;
		cDb _dbObject = null;

		private readonly int m_iEventProcessingLoopLimit = 50;


		private readonly System.Messaging.MessageQueue _queue;
		private readonly string _messageQueueName;
		protected readonly WriteLogDelegate _logger;

		private int _RetryLimit = 1;
		#endregion

		#region Abstract Functions

		/// <summary>
		/// Adds results to lst using the shared connection and transaction; these are only
		/// committed when the whole batch ends in Success or Retry.
		/// </summary>
		protected abstract MessageProcessingResult ProcessMessageToList(object message, int appSpecific, ref List<object> lst, DbConnection conn, DbTransaction trans);
		/// <summary>
		/// dataOut, if set, is passed to MessageProcessingDone listeners.
		/// </summary>
		protected abstract MessageProcessingResult ProcessMessage(object message, int appSpecific, ref object dataOut);

		/// <summary>Event to be fired when processing is done on a Queue item.</summary>
		public event EventHandler<DataProcessedEventArgs> MessageProcessingDone;

		#endregion

		#region Properties

		public bool CanRead
		{
			get { return _canRead; }
		}

		public bool CanWrite
		{
			get { return _canWrite; }
		}

		public int RetryLimit
		{
			set { _RetryLimit = value; }
			get { return _RetryLimit; }
		}

		public cDb DBObject
		{
			set { _dbObject = value; }
			get { return _dbObject; }
		}

		public bool MultipleProcessing
		{
			set { _multipleProcessing = value; }
			get { return _multipleProcessing; }
		}

		public bool DiscardInvalidMessages { get; set; }

		protected System.Messaging.MessageQueue MessageQueue
		{
			get { return _queue; }
		}

		public string MessageQueueName
		{
			get { return _messageQueueName; }
		}
		#endregion

		#region Constructor
		/// <summary>
		/// The message queue object
		/// </summary>
		/// <param name="messageQueueName"></param>
		/// <param name="multipleProcessing">
		/// Whether the queue should peek at and process many messages at a time
		/// from the message queue when it detects new additions. Processing many messages
		/// at a time in this way means that "sender" functions which seek a response
		/// from this service are not guaranteed a timely response. If your message processing
		/// is dependent on a database and thus requires a timestamped receipt, you must
		/// set this flag to false.</param>
		/// <param name="dbObject">Database to us for multiples</param>
		/// <param name="log"></param>
		/// <param name="typeList"></param>
		protected QueuedService(string messageQueueName, bool multipleProcessing, cDb dbObject, WriteLogDelegate log, Type[] typeList)
		{
			if (log == null)
			{
				throw new ArgumentNullException(nameof(log));
			}

			if (messageQueueName == null)
			{
				throw new ArgumentNullException(nameof(messageQueueName));
			}
			if (string.IsNullOrWhiteSpace(messageQueueName))
			{
				throw new ArgumentOutOfRangeException(nameof(messageQueueName));
			}

			_logger = log;
			_messageQueueName = messageQueueName;
			_multipleProcessing = multipleProcessing;
			_dbObject = dbObject;

			EnsureInitialized(false);

			_queue = CreateQueue(typeList);

			// MSMQ cannot turn an existing non-transactional queue into a transactional one, so
			// the queue is deleted and recreated; any messages it held are lost.
			if (!_queue.Transactional)
			{
				System.Messaging.MessageQueue.Delete(MessageQueueName);
				// Passing true skips the _initialized shortcut, so the queue is created again
				// after the delete above.
				EnsureInitialized(true);
				_queue = CreateQueue(typeList);
			}
		}

		protected virtual System.Messaging.MessageQueue CreateQueue(Type[] typeList)
		{
			// The filter has to request AppSpecific, because reads use that value as the retry
			// count.
			var Queue = new System.Messaging.MessageQueue(MessageQueueName)
			{
				MessageReadPropertyFilter = { AppSpecific = true }
				,Formatter = new XmlMessageFormatter(typeList)
			};

			_canWrite = Queue.CanWrite;
			_canRead = Queue.CanRead;
			return Queue;
		}
		#endregion

		#region Send Functions
		/// <summary>
		/// Send an object to the message queue.
		/// </summary>
		/// <param name="request"></param>
		/// <param name="appSpecific"></param>
		protected void Send(object request, int appSpecific)
		{
			EnsureInitialized(false);

			var Msg = new Message
			{
				Body = request,
				Recoverable = true,
				AppSpecific = appSpecific,
				Formatter = _queue.Formatter
			};

			// Send failures are logged and the message is dropped; nothing is rethrown to the
			// caller.
			using (var Transaction = new MessageQueueTransaction())
			{
				Transaction.Begin();
				try
				{
					_queue.Send(Msg, Transaction);
					Transaction.Commit();
				}
				catch (Exception ex)
				{
					_logger("Error sending message: " + ex, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE);
					Transaction.Abort();
				}
			}
		}

		/// <summary>
		/// Sends many requests via a transacted batch.
		/// </summary>
		/// <remarks>A single transaction will try to send all messages.</remarks>
		/// <param name="requests"></param>
		/// <param name="appSpecific"></param>
		protected void SendBatch(List<string> requests, int appSpecific)
		{
			EnsureInitialized(false);

			// Every request is sent in one transaction: if one send fails, none of the batch is
			// delivered. An empty list commits an empty transaction.
			using (var Transaction = new MessageQueueTransaction())
			{
				Transaction.Begin();
				try
				{
					foreach (var request in requests)
					{
						var Msg = new Message
						{
							Body = request,
							Recoverable = true,
							AppSpecific = appSpecific,
							Formatter = _queue.Formatter
						};

						_queue.Send(Msg, Transaction);
					}
					Transaction.Commit();
				}
				catch (Exception ex)
				{
					_logger("Error sending messages: " + ex, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE);
					Transaction.Abort();
				}
			}
		}
		#endregion

		#region Queue Management

		/// <summary>
		/// Calling Start more than once adds the handler again, so one peek would run it twice.
		/// </summary>
		public void Start()
		{
			EnsureInitialized(false);

			// Only one handler is attached, chosen from MultipleProcessing at this point; changing
			// the property later has no effect until Start is called again.
			if (_multipleProcessing)
				_queue.PeekCompleted += HandleMessagePeekList;
			else
				_queue.PeekCompleted += HandleSingleMessagePeek;

			_started = true;

			_queue.BeginPeek();
		}

		public void Stop()
		{
			if (_queue != null)
			{
				_queue.PeekCompleted -= HandleSingleMessagePeek;
				_queue.PeekCompleted -= HandleMessagePeekList;

				_queue.Close();
			}

			_started = false;
		}

		/// <summary>
		/// When bSecond is false, the check runs only once per instance. When it is true, the check
		/// runs again and the queue is created if it is missing.
		/// </summary>
		protected void EnsureInitialized(bool bSecond)
		{
			if (!bSecond && _initialized)
				return;

			try
			{
				if (!System.Messaging.MessageQueue.Exists(MessageQueueName))
				{
					// The true argument creates the queue as transactional, which the
					// transactional Send and Receive calls depend on.
					System.Messaging.MessageQueue.Create(MessageQueueName, true);
				}
			}
			catch (InvalidOperationException ex)
			{
				_logger("Failed to create MSMQ Message Queue -- check to ensure MSMQ is installed, that the queue has been created, and/or that the application user has the correct permissions to create a queue " + ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE);
				throw;
			}
			_initialized = true;
		}
		#endregion

		#region Helpers

		// Sends a message as part of the given transaction; returns false if the send fails.
		private bool SendInTransaction(object request, int appSpecific, MessageQueueTransaction transaction)
		{
			try
			{
				_queue.Send(new Message
				{
					Body = request,
					Recoverable = true,
					AppSpecific = appSpecific,
					Formatter = _queue.Formatter
				}, transaction);
				return true;
			}
			catch (Exception ex)
			{
				_logger("Error sending message: " + ex, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE);
				return false;
			}
		}

		//Process a *single* message
		private void HandleSingleMessagePeek(Object sender, PeekCompletedEventArgs args)
		{
			// EndPeek only finishes the asynchronous peek; the message is still on the queue until
			// the transactional Receive below takes it.
			_queue.EndPeek(args.AsyncResult);
			object ToSendBack = null;
			MessageProcessingResult eResult;

			using (var Transaction = new MessageQueueTransaction())
			{
				Transaction.Begin();
				int iAppSpecific = 0;
				object objData = null;
				try
				{
					var Msg = _queue.Receive(Transaction);

					// A null message is committed and the method returns without calling
					// BeginPeek, so the peek loop does not restart on this path.
					if (Msg == null)
					{
						_logger("Null message in queue -- aborting...", LOG_TYPE.WARNING, LOG_SOURCE.SERVICE);
						Transaction.Commit();
						return;
					}

					iAppSpecific = Msg.AppSpecific;
					Msg.Formatter = _queue.Formatter;
					objData = Msg.Body;

					eResult = ProcessMessage(objData, iAppSpecific, ref ToSendBack);
				}
				catch (Exception ex)
				{
					_logger("Error Processing Queued message: " + ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE);
					Trace.TraceError("Error queuing message: " + ex);
					eResult = MessageProcessingResult.Failed;
				}

				switch (eResult)
				{
					// Failed, including any exception from Receive or ProcessMessage, aborts the
					// transaction and leaves the message on the queue, where it is peeked again.
					default:
						Transaction.Abort();
						break;
					// The message is resent in the same transaction with AppSpecific raised by
					// one, so a message received with 2 is sent back with 3. The received copy is
					// then committed as consumed; if the resend fails, the transaction is aborted.
					// RetryLimit is not checked here.
					case MessageProcessingResult.Retry:
						if (objData != null)
						{
							iAppSpecific++;
							if (!SendInTransaction(objData, iAppSpecific, Transaction))
							{
								Transaction.Abort();
								eResult = MessageProcessingResult.Failed;
								break;
							}
						}
						Transaction.Commit();
						break;
					case MessageProcessingResult.Success:
						{
							Transaction.Commit();
							break;
						}
				}
			}

			// Call event listener if successful
			if (eResult != MessageProcessingResult.Failed)
			{
				var lstToSend = new List<object>();

				if (ToSendBack != null)
				{
					lstToSend.Add(ToSendBack);
				}

				MessageProcessingDone?.Invoke(this, new DataProcessedEventArgs(lstToSend));
			}

			// Each handler starts the next peek itself, so after Stop clears _started the loop
			// ends once the current handler returns.
			if (_started)
			{
				_queue.BeginPeek();
			}
		}


		//
		// This function will fetch *a lot* of data from the queue, then try to bulk process
		// it. If the bulk processing fails the queue entries will be returned to the queue. The query
		// result is also paged in segments in the function call to break large transactions into
		// manageable chunks.
		//

		private void HandleMessagePeekList(Object sender, PeekCompletedEventArgs args)
		{
			_queue.EndPeek(args.AsyncResult);
			// Execution continues after the wait even when _dbObject is still null; the null
			// dereference below is caught and reported as Failed.
			if (_dbObject == null)
			{
				_logger("Message Queue Data Found but No Database Available. Waiting 5 seconds and retrying", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE);
				Thread.Sleep(5000);
			}

			DbConnection Conn = null;
			DbTransaction DBTrans = null;

			var iAppSpecific = 0;
			object objData = null;
			var sErrorMessage = "";
			var eResult = MessageProcessingResult.Failed;
			var lstToSend = new List<object>();

			using (var MSMQTrans = new MessageQueueTransaction())
			{
				MSMQTrans.Begin();
				try
				{
					// A null connection means it could not be created, and sErrorMessage holds
					// the reason that is logged further down.
					Conn = _dbObject.CreateDbConnection(ref sErrorMessage);

					if (Conn != null)
					{
						Conn.Open();
						DBTrans = Conn.BeginTransaction();

						using (var enumerator = _queue.GetMessageEnumerator2())
						{
							// Read EnumeratorMaxResult messages
							enumerator.MoveNext();
							Message msg = null;

							var iIndex = 0;
							// At most m_iEventProcessingLoopLimit (50) messages share one MSMQ and
							// one database transaction; the remainder is picked up by the next
							// peek.
							for (; iIndex < m_iEventProcessingLoopLimit; ++iIndex)
							{
								// This waits up to 5 seconds for a message; when none arrives the
								// timeout ends the batch early.
								try
								{
									msg = enumerator.RemoveCurrent(TimeSpan.FromSeconds(5), MSMQTrans);
								}
								catch (MessageQueueException mqe) when (mqe.MessageQueueErrorCode == MessageQueueErrorCode.IOTimeout)
								{
									msg = null;
								}
								if (msg == null)
									break;

								iAppSpecific = msg.AppSpecific;
								msg.Formatter = _queue.Formatter;
								objData = msg.Body;

								// Import into DB
								eResult = ProcessMessageToList(objData, iAppSpecific, ref lstToSend, Conn, DBTrans);
								// The first non-success result ends the batch, and the switch
								// below applies that result to every message removed so far.
								if (eResult != MessageProcessingResult.Success)
									break;

								// RemoveCurrent moves the cursor past the removed message, so the
								// enumerator is reset and advanced to read the new head of the
								// queue on the next pass.
								enumerator.Reset();
								enumerator.MoveNext();
							}
						}
					}
					else
					{
						_logger("Database Connection Failed: " + sErrorMessage, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE);
						eResult = MessageProcessingResult.Failed;
					}
				}
				catch (Exception ex)
				{
					_logger("Error Processing Queued message: " + ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE);
					Trace.TraceError("Error queuing message: " + ex);
					eResult = MessageProcessingResult.Failed;
				}

				// Respond to the message
				switch (eResult)
				{
					// Any result not handled by the other cases is treated as a failure: both
					// transactions are rolled back so the removed messages return to the queue.
					default:
						if (DBTrans != null)
						{
							DBTrans.Rollback();
						}
						MSMQTrans.Abort();
						break;
					// Retry resends only the last message read, with AppSpecific raised by one, in
					// the MSMQ transaction, then commits the removals and the database work.
					case MessageProcessingResult.Retry:
						if (objData != null)
						{
							iAppSpecific++;
							if (!SendInTransaction(objData, iAppSpecific, MSMQTrans))
							{
								if (DBTrans != null)
								{
									DBTrans.Rollback();
								}
								MSMQTrans.Abort();
								eResult = MessageProcessingResult.Failed;
								break;
							}
						}
						MSMQTrans.Commit();
						if (DBTrans != null)
						{
							DBTrans.Commit();
						}
						break;
					case MessageProcessingResult.Failed:
						MSMQTrans.Abort();
						if (DBTrans != null)
						{
							DBTrans.Rollback();
						}
						break;
					case MessageProcessingResult.Success:
						MSMQTrans.Commit();
						if (DBTrans != null)
						{
							DBTrans.Commit();
						}
						break;
				}
				// Cleanup
				if (DBTrans != null)
				{
					DBTrans.Dispose();
					DBTrans = null;
				}
				if (Conn != null)
				{
					if (Conn.State == ConnectionState.Open)
					{
						Conn.Close();
					}
					Conn.Dispose();
					Conn = null;
				}

			}

			// Call event listener if successful
			if (eResult != MessageProcessingResult.Failed)
			{
				MessageProcessingDone?.Invoke(this, new DataProcessedEventArgs(lstToSend));
			}

			if (_started)
			{
				_queue.BeginPeek();
			}
		}
		#endregion

		#region Dispose and cleanup
		public virtual void Dispose()
		{
			Stop();
		}
		#endregion
		#region Class DataProcessedEventArgs
		public class DataProcessedEventArgs : EventArgs
		{
			public List<object> lstData;

			public DataProcessedEventArgs(List<object> lst)
			{
				lstData = lst;
			}
		}
		#endregion
	}
}
