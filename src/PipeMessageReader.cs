using System;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic.CompilerServices;

internal sealed class PipeMessageReader : ManagedRecordBase
{
	static PipeMessageReader()
	{
		PipeMessageReader.failureChance = 0;
		PipeMessageReader.failureInterval = 0L;
		string text = string.Empty;
		if (ConfigReader.TryGetValue(StringTable.Get(32355700), ref text) && !string.IsNullOrWhiteSpace(text))
		{
			PipeMessageReader.failureChance = int.Parse(text);
			Diagnostics.Log(StringTable.Get(32355679), PipeMessageReader.failureChance, null, null, null, null, null, null, null, null, null);
		}
		if (ConfigReader.TryGetValue(StringTable.Get(32355615), ref text) && !string.IsNullOrWhiteSpace(text))
		{
			PipeMessageReader.failureInterval = long.Parse(text) << 9;
			Diagnostics.Log(StringTable.Get(32355587), PipeMessageReader.failureInterval, null, null, null, null, null, null, null, null, null);
		}
	}

	public PipeMessageReader()
	{
		this.enabled = true;
		this.queryRangesEnabled = false;
		this.syncRoot = new RecordSink();
	}

	protected override bool ApplyMaskedWrite(long position, byte[] buffer, long count, int offset, int flags)
	{
		bool result;
		if (PipeMessageReader.failureChance > 0 && PipeErrors.NextRandom((long)PipeMessageReader.failureChance) == 0L)
		{
			FillPattern.Apply(buffer, offset, count);
			result = false;
		}
		else if (PipeMessageReader.failureInterval > 0L && position % PipeMessageReader.failureInterval == 0L)
		{
			FillPattern.Apply(buffer, offset, count);
			result = false;
		}
		else
		{
			result = base.ApplyMaskedWrite(position, buffer, count, offset, flags);
		}
		return result;
	}

	protected override bool IsEnabled
	{
		get
		{
			return this.enabled;
		}
	}

	internal override bool IsSuspended()
	{
		object[] array = new object[]
		{
			this
		};
		return (bool)RuntimeHost.GetInstance().InvokeFunction(RuntimeHost.GetContext(), "Ra]X2f%8E\"", array);
	}

	internal override void Resume()
	{
		object[] array = new object[]
		{
			this
		};
		RuntimeHost.GetInstance().InvokeAction(RuntimeHost.GetContext(), "", array);
	}

	protected override string GetLookupKey
	{
		get
		{
			return StringTable.Get(32355356);
		}
	}

	internal override string Description
	{
		get
		{
			return string.Format(StringTable.Get(32355516), this.fileName);
		}
	}

	internal override long LengthLimit
	{
		get
		{
			object[] array = new object[]
			{
				this
			};
			return (long)RuntimeHost.GetInstance().InvokeFunction(RuntimeHost.GetContext(), "`7*)\\f%8El", array);
		}
	}

	internal override RecordContext.RecordState StateInfo
	{
		get
		{
			object[] array = new object[]
			{
				this
			};
			return (RecordContext.RecordState)RuntimeHost.GetInstance().InvokeFunction(RuntimeHost.GetContext(), "+Oe]bf%8Ep", array);
		}
	}

	internal override void PopulateListView(System.Windows.Forms.ListView listView)
	{
		object[] array = new object[]
		{
			this,
			listView
		};
		RuntimeHost.GetInstance().InvokeAction(RuntimeHost.GetContext(), "", array);
	}

	public override string DisplayName
	{
		get
		{
			object[] array = new object[]
			{
				this
			};
			return (string)RuntimeHost.GetInstance().InvokeFunction(RuntimeHost.GetContext(), "aOAM`f%8F(", array);
		}
		set
		{
			object[] array = new object[]
			{
				this,
				value
			};
			RuntimeHost.GetInstance().InvokeAction(RuntimeHost.GetContext(), "", array);
		}
	}

	private void LogMessage(string message)
	{
		object[] array = new object[]
		{
			this,
			message
		};
		RuntimeHost.GetInstance().InvokeAction(RuntimeHost.GetContext(), "", array);
	}

	private void LogMessageAt(string message, long value)
	{
		object[] array = new object[]
		{
			this,
			message,
			value
		};
		RuntimeHost.GetInstance().InvokeAction(RuntimeHost.GetContext(), "", array);
	}

	private void LogMessageWithValue(string message, long value)
	{
		object[] array = new object[]
		{
			this,
			message,
			value
		};
		RuntimeHost.GetInstance().InvokeAction(RuntimeHost.GetContext(), "", array);
	}

	internal override void LogEvent(string message, RecordContext.RecordKind kind, RecordContext.RecordSource source, long offset, RecordContext context)
	{
		object[] array = new object[]
		{
			this,
			message,
			kind,
			source,
			offset,
			context
		};
		RuntimeHost.GetInstance().InvokeAction(RuntimeHost.GetContext(), "", array);
	}

	internal override bool IsActive
	{
		get
		{
			object[] array = new object[]
			{
				this
			};
			return (bool)RuntimeHost.GetInstance().InvokeFunction(RuntimeHost.GetContext(), "VUNo>f%8E\"", array);
		}
	}

	internal override void SetOffset(long offset)
	{
		object[] array = new object[]
		{
			this,
			offset
		};
		RuntimeHost.GetInstance().InvokeAction(RuntimeHost.GetContext(), "", array);
	}

	internal override bool IsReusable
	{
		get
		{
			return true;
		}
	}

	internal override bool TryPeekPipe(long offset, long length)
	{
		bool result;
		if (!this.queryRangesEnabled)
		{
			result = false;
		}
		else
		{
			checked
			{
				lock (this.syncRoot)
				{
					uint controlCode = 606415U;
					PipeMessageReader.PipeHeader header = default(PipeMessageReader.PipeHeader);
					header.Offset = offset;
					header.Length = length;
					int headerSize = Marshal.SizeOf<PipeMessageReader.PipeHeader>();
					IntPtr headerBuffer = Marshal.AllocHGlobal(headerSize);
					Marshal.StructureToPtr<PipeMessageReader.PipeHeader>(header, headerBuffer, false);
					int outputSize = 4096;
					IntPtr outputBuffer = Marshal.AllocHGlobal(outputSize);
					try
					{
						uint bytesReturned = 0U;
						if (NativePipe.DeviceIoControl(this.handle, controlCode, headerBuffer, (uint)headerSize, outputBuffer, (uint)outputSize, ref bytesReturned, IntPtr.Zero))
						{
							if (bytesReturned == 0UL)
							{
								result = true;
								return result;
							}
							result = false;
							return result;
						}
						else
						{
							int lastWin32Error = Marshal.GetLastWin32Error();
							if (lastWin32Error == 234)
							{
								result = false;
								return result;
							}
							throw new PipeErrors.PipeException(StringTable.Get(32357364) + Conversions.ToString(lastWin32Error));
						}
					}
					finally
					{
						Marshal.FreeHGlobal(headerBuffer);
						Marshal.FreeHGlobal(outputBuffer);
					}
				}
			}
		}
		return result;
	}

	private static int failureChance;

	private static long failureInterval;

	private bool enabled;

	private bool queryRangesEnabled;

	private RecordSink syncRoot;

	private struct PipeHeader
	{
		public long Offset;

		public long Length;
	}
}
