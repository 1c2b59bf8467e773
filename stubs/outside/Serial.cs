// Stand-in for the serial port library. Mono's SerialPort cannot open a pseudo-terminal, so port
// n is the device (a FIFO or pty) named "COM" + n in the working folder, read as a file.
namespace Serial
{
	public class Serial
	{
		public int BitRate;
	}
}
