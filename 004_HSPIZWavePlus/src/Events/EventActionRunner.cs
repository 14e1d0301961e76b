/*
 * Queues event actions and runs them one at a time on a single background consumer started by the
 * constructor. Queue capacity comes from the INI setting, with a default of 100.
 */
using HomeSeer.PluginSdk;
using System;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;

namespace HSPI_ZWavePlus.Events
{
	class EventActionRunner
	{
		static private Controller _controller;
		static private IHsController _hs;
		static private int _queueCapacity;

		private Channel<EventActionBase> _channel;
		private CancellationTokenSource _cts;
		private Task _consumerTask;

		static EventActionRunner()
		{
			_controller = Controller.GetInstance();
			_hs = _controller.HS;

			_queueCapacity = Convert.ToInt32(_hs.GetINISetting("GENERAL", "event_action_queue_capacity", 100.ToString(), _controller.IniFile));
		}

		public EventActionRunner()
		{
			// Because QueueAction uses TryWrite, a full queue rejects the action at once instead
			// of making the caller wait.
			var options = new BoundedChannelOptions(_queueCapacity)
			{
				FullMode = BoundedChannelFullMode.Wait,
				SingleReader = true,
				SingleWriter = false
			};

			_channel = Channel.CreateBounded<EventActionBase>(options);
			_cts = new CancellationTokenSource();
			// The consumer starts immediately. Stop cancels it and blocks until it has finished.
			_consumerTask = ConsumeDataAsync(_channel.Reader, _cts.Token);
		}

		public void Stop()
		{
			_cts.Cancel();
			_consumerTask.Wait();
		}

		public bool QueueAction(EventActionBase action)
		{
			if (!_channel.Writer.TryWrite(action))
			{
				Logger.LogWarning($"Failed to queue event action, queue is full (N > {_queueCapacity}). Event action will not be executed.");
				return false;
			}
			return true;
		}

		private async Task ConsumeDataAsync(ChannelReader<EventActionBase> reader, CancellationToken token)
		{
			try
			{
				while (!token.IsCancellationRequested)
				{
					// When cancelled, ReadAsync throws OperationCanceledException, which ends the
					// loop. Actions still in the queue are not run.
					var action = await reader.ReadAsync(token);
					try
					{
						// The action's boolean result is ignored. A thrown exception is logged and
						// the loop moves on to the next action.
						await action.Run();
					}
					catch (Exception ex)
					{
						Logger.LogError("Unexpected error while running event action:" + ex.Message);
					}
				}
			}
			catch (OperationCanceledException)
			{
				Logger.LogDebug("Event Action Runner Task has ended.");
			}
			catch (Exception ex)
			{
				Logger.LogError("Event Action Runner Task has ended unexpectedly. " + ex.Message);
			}
		}
	}
}
