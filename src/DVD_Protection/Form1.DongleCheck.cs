/*
 * Keeps a usage counter in hidden sectors of a removable drive used as a license key, and enables
 * or disables the form's controls from it. chkDongle2 walks the candidate drives from
 * getDongleName and finds a data-partition sector number in sector 0. It decrypts a record of six
 * counts stored near that sector, puts them in createDongle.Dongle and opens the read/write
 * DiskStream held in dongle. dongleMinus and donglePlus reread that record, change the done or
 * failed count, encrypt it again and write it back through writeDongleSector. Both need chkDongle2
 * to have set dongle, drive and DataPartitionAddress first. All three methods end by passing
 * either an error code or a "done/allowed" string to the UI.
 */
using System;
using System.Collections;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Management;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Security.Permissions;

using DiskManagement;
using DiskLib;

using Microsoft.Win32;

using Ionic.Zip;

namespace DVD_Protection
{
	public partial class Form1 : Form
	{
		#region 防破解
		/// <summary>
		/// The whole run holds dongleLock, so calls run one at a time. context.result ends as the
		/// done count when the check passes, -1 for an unreadable or invalid record or any caught
		/// error, -2 when no uses remain, and -3 when there is no candidate drive. With insert
		/// true, helper modules are loaded before the read and unloaded at the end.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
		private void chkDongle2(bool insert)
		{
			Console.WriteLine("chkDongle2, insert=:{0}", insert);

			lock (dongleLock)
			{
				DongleRunContext context = new DongleRunContext();
				context.Owner = this;
				context.result = -1;
				context.total = 0;

				try
				{
					ArrayList alDongle = getDongleName();
					bool alreadyChecked = false;
					// Fast path: the cached drive is still listed and its getDriveData still
					// matches. With only one candidate, or with uses left, the cached counts are
					// reused and the disk is not read again.
					if (alDongle.Contains(createDongle.Dongle.drive) && getDriveData(createDongle.Dongle.drive).Equals(createDongle.Dongle.drivedata))
					{
						if (alDongle.Count == 1 || createDongle.Dongle.NumProcessesDone < createDongle.Dongle.NumProcessesAllowed)
						{
							Console.WriteLine("chkDongle2, don't need to do Dongle check");
							// When convertState is 0 the method returns before storing the result
							// or touching the UI. Nothing has been loaded at this point, so no
							// cleanup is skipped.
							if (convertState != 0)
							{
								if (createDongle.Dongle.result >= 0)
								{
									context.total = createDongle.Dongle.NumProcessesAllowed;
									context.result = createDongle.Dongle.NumProcessesDone;
								}
								else
								{
									context.result = createDongle.Dongle.result;
								}

								alreadyChecked = true;
							}
							else
							{
								return;
							}
						}
						else
						{
							Console.WriteLine("chkDongle2, who pulls the card off?");
						}
					}

					// A full scan clears the usage flags first, so a failed scan leaves useDongle
					// false.
					if (!alreadyChecked)
					{
						useDongle = false;
						DongleExpired = false;
						DongleNotFound = false;

						// num indexes alDongle through getDongleDrive. The first time an index
						// above 0 yields no drive, num steps back by one and the pass is retried.
						// For example, with two entries and num 1 returning "", the pass retries
						// with num 0; a second empty result gives -3.
						bool bfirstDongle = true;
						int num = 0;

						while (true)
						{
							label2.Invoke(new MethodInvoker(SetInitializingStatus));

							// The cached identity is cleared before each pass, so a pass that
							// fails leaves no drive recorded from an earlier pass.
							createDongle.Dongle.DongleName = "";
							createDongle.Dongle.drive = "";
							createDongle.Dongle.drivedata = "";
							createDongle.Dongle.DataPartitionAddress = 0;

							if (dongle != null)
							{  //如果有，关闭先
								dongle.Close();
								dongle = null;
							}

							string drive = getDongleDrive(alDongle, num);

							string drivedata = drive.Equals("") ? "" : getDriveData(drive);

							if (drive.Equals(""))
							{
								if (bfirstDongle && num > 0)
								{
									bfirstDongle = false;
									num--;
									continue;
								}
								context.result = -3;
								break;
							}

							// Insert path: extracts and loads the helper modules and calls
							// ReadDongleData. If it reports NumProcessesAllowed of 0 or more,
							// overWriteDongle runs on the drive. The drive is then resolved again
							// from index 0.
							if (insert)
							{
								extraDll();
								createDongle.VirtualDriveModule virtualDriveModule = new createDongle.VirtualDriveModule();
								if (virtualDriveModule.LoadModule())
								{
									Console.WriteLine("LoadModule Success");
								}

								if (createDongle.modDDStats.ReadDongleData())
								{
									foreach (string var in alDongle)
									{
										Console.WriteLine(var);
									}

									if (createDongle.modDDStats.NumProcessesAllowed >= 0)
									{
										overWriteDongle(drive);
										Console.WriteLine("ReadDongleData new drive succeed");
									}

									drive = getDongleDrive(alDongle, 0);
									if (drive.Equals(""))
									{
										context.result = -1;
									}
								}
							}

							// Default data start is 99% of the device size in 512-byte sectors,
							// using integer division. For example, 1,024,000,000 bytes gives
							// 2,000,000 sectors, then 20,000, then 1,980,000.
							long num2 = DiskManagement.IoCtl.getDeviceLength(drive) / 512L / 100L * 99L;

							BitConverter.GetBytes(num2);


							// Bytes 470–473 of sector 0 are copied into the low four bytes of an
							// 8-byte buffer. The upper four bytes stay zero, so ToInt64 gives a
							// value from 0 to 2^32−1.
							byte[] array = new byte[512];
							array = readSector(drive, 0, array.Length);  //读取0扇区

							byte[] array2 = new byte[8];
							array2[0] = array[470];
							array2[1] = array[471];
							array2[2] = array[472];
							array2[3] = array[473];

							long num3 = BitConverter.ToInt64(array2, 0);
							// The stored sector is used only if it is positive and below the
							// device's sector count. Otherwise the drive is reported as lacking
							// the version 2.0 mark, with result -1.
							if (num3 > 0L && num3 < DiskManagement.IoCtl.getDeviceLength(drive) / 512L)
							{
								num2 = num3;
								// Two copies of the record are tried: i 0 at num2+210 and i 1 at
								// num2+2000. In each 4096-byte block, the first 512 bytes hold the
								// log count and the next part holds the ciphertext.
								long num4 = num2 + 210L;
								for (int i = 0; i < 2; i++)
								{
									array = new byte[4096];
									if (i == 1)
									{
										num4 = num2 + 2000L;
									}

									Console.WriteLine("read dongle loop index : {0}", i);

									array = readSector(drive, num4, array.Length);
									byte[] bytes = Encoding.Default.GetBytes("APXTAG");

									int num5 = 0;
									int j;
									// Looks for the first four bytes of the tag within the first
									// 256 bytes. num5 becomes the length of the text before the
									// tag. A match at offset 0 leaves num5 at 0 and counts as not
									// found.
									for (j = 0; j < 256; j++)
									{
										if (array[j] == bytes[0] && array[j + 1] == bytes[1] && array[j + 2] == bytes[2] && array[j + 3] == bytes[3])
										{
											num5 = j;
											break;
										}
									}

									if (num5 > 0 && num5 < 256)
									{

										byte[] array3 = new byte[num5];
										for (j = 0; j < num5; j++)
										{
											array3[j] = array[j];
										}
										// The prefix is read as a decimal logCount. Text that is
										// not a number throws, and the outer catch turns that into
										// -1.
										string s = Encoding.UTF8.GetString(array3);
										createDongle.Dongle.logCount = Convert.ToInt32(s);

										num5 = 0;
										// The same tag scan runs from offset 512, and its position
										// gives the ciphertext length.
										for (j = 0; j < 256; j++)
										{
											if (array[512 + j] == bytes[0] && array[512 + j + 1] == bytes[1] && array[512 + j + 2] == bytes[2] && array[512 + j + 3] == bytes[3])
											{
												num5 = j;
												break;
											}
										}

										if (num5 > 0 && num5 < 256)
										{
											byte[] source = new byte[num5];
											for (j = 0; j < num5; j++)
											{
												source[j] = array[512 + j];
											}

											MD5CryptoServiceProvider mD5CryptoServiceProvider = new MD5CryptoServiceProvider();
											SHA256 sHA = new SHA256Managed();
											// The AES key is the 32-byte SHA-256 of a fixed
											// string. The IV is the 16-byte MD5 of this drive's
											// getDriveData, so a record only decrypts on the drive
											// whose data gave that IV.
											byte[] rgbKey = sHA.ComputeHash(Encoding.Default.GetBytes("36579EF1C1C9FD987185245A2BDD8EA9"));
											byte[] rgbIV = mD5CryptoServiceProvider.ComputeHash(Encoding.Default.GetBytes(getDriveData(drive)));

											string text = DecryptStringFromBytes_Aes(source, rgbKey, rgbIV);

											// A failed decrypt sets -1 and leaves the copy loop,
											// not the drive loop. The exit test at the end of the
											// pass then decides whether the next drive is tried.
											if (text == null)
											{

												context.result = -1;
												Console.WriteLine("DecryptStringFromBytes_Aes error");
												break;
											}

											char[] separator = new char[]
								{
									' ',
									',',
									'.',
									':',
									'\t'
								};

											// The six fields are read in this order: allowed,
											// done, failed, state, backup times, recovery times.
											string[] array4 = text.Split(separator);
											createDongle.Dongle.NumProcessesAllowed = Convert.ToInt32(array4[0]);
											createDongle.Dongle.NumProcessesDone = Convert.ToInt32(array4[1]);
											createDongle.Dongle.NumProcessesFailed = Convert.ToInt32(array4[2]);
											createDongle.Dongle.State = Convert.ToInt32(array4[3]);
											createDongle.Dongle.BackupTimes = Convert.ToInt32(array4[4]);
											createDongle.Dongle.RecoveryTimes = Convert.ToInt32(array4[5]);

											// Remaining uses are allowed minus done. The record is
											// valid only when allowed > 0 and 0 ≤ remaining ≤
											// allowed. For example, allowed 100 and done 40 give
											// remaining 60 and result 40.
											int num6 = createDongle.Dongle.NumProcessesAllowed - createDongle.Dongle.NumProcessesDone;
											context.total = createDongle.Dongle.NumProcessesAllowed;
											int num7 = createDongle.Dongle.NumProcessesDone;
											if (createDongle.Dongle.NumProcessesAllowed > 0 && num6 >= 0 && num6 <= createDongle.Dongle.NumProcessesAllowed)
											{
												// i reaches 1 only when the first copy was not
												// accepted. The block read from the second copy is
												// then passed to writeDongleSector at the partition
												// start. If that write fails, the result is -1 and
												// the loop stops.
												if (i == 1)
												{
													if (writeDongleSector(drive, num2, array))
													{
														Console.WriteLine("the second backup is syn with the first one", i);
													}
													else
													{
														Console.WriteLine("iLoop :{0}, result = -2", i);
														context.result = -1;
														Console.WriteLine("iLoop :{0}, recover backup");
														break;
													}
												}

												// If byte 466 of sector 0 is nonzero, it is set to
												// zero and the sector is written back.
												array = new byte[512];
												array = readSector(drive, 0, array.Length);
												if (array[466] != 0)
												{
													array[466] = 0;
													writeSector(drive, 0L, array);
												}

												// Uses remain: the drive identity and partition
												// address are stored, and a read/write DiskStream is
												// kept in dongle for dongleMinus and donglePlus.
												if (num6 > 0)
												{
													context.result = num7;
													createDongle.Dongle.DongleName = drive;
													createDongle.Dongle.drive = drive;
													createDongle.Dongle.drivedata = drivedata;
													createDongle.Dongle.DataPartitionAddress = num2;
													dongle = new DiskStream(createDongle.Dongle.drive, FileAccess.ReadWrite);
													Console.WriteLine("read dongle data success");

													break;
												}
												// No uses remain: the drive and stream are still
												// stored so later updates can reach them, but the
												// result is -2.
												createDongle.Dongle.DongleName = drive;
												createDongle.Dongle.drive = drive;
												createDongle.Dongle.drivedata = drivedata;
												createDongle.Dongle.DataPartitionAddress = num2;
												dongle = new DiskStream(createDongle.Dongle.drive, FileAccess.ReadWrite);

												context.result = -2;
												Console.WriteLine("dongle expired");
												break;
											}
											context.result = -1;
											Console.WriteLine(" NumProcessesAllowed error");
										}
										else
										{
											context.result = -1;
											Console.WriteLine("don't find second backup data");
										}
									}
									else
									{
										context.result = -1;
										Console.WriteLine("don't find first backup data");
									}
								}
							}
							else
							{
								context.result = -1;
								Console.WriteLine("dongle' s mark is not found ,is't version 2.0");
							}

							// The drive loop stops on any result other than -1 or -2, after the
							// one step-back retry, or when this drive is the last one in alDongle.
							// Otherwise num moves on to the next candidate.
							if (!(context.result.Equals(-1) || context.result.Equals(-2)) || (!bfirstDongle || alDongle.IndexOf(drive) == alDongle.Count - 1))
							{
								break;
							}
							num++;
							Console.WriteLine("Get the second unformatted volume, num:{0}", num);
						}
					}
				}
				catch (UnauthorizedAccessException ex)
				{
					// This catch leaves context.result unchanged and only shows the message boxes.
					ex.ToString();
					MessageBox.Show(ex.ToString() + "AdministrationPrivilege Exception");
					string text2 = "Lack of permissions";
					string caption = "System disk Tip";
					MessageBoxButtons buttons = MessageBoxButtons.OK;
					MessageBox.Show(text2, caption, buttons);
				}
				catch (SEHException ex2)
				{
					context.result = -1;
					Console.WriteLine(ex2.ToString());
				}
				catch (COMException ex3)
				{
					context.result = -1;
					Console.WriteLine(ex3.ToString());
				}
				catch (AccessViolationException ex4)
				{
					context.result = -1;
					Console.WriteLine(ex4.ToString());
				}
				catch (Exception ex5)
				{
					context.result = -1;
					Console.WriteLine(ex5.ToString() + " Get Directory Exception");
				}

				// The result is stored for the fast path on the next call.
				createDongle.Dongle.result = context.result;
				// An error code is passed to UIchange_disableButton. A success shows done and
				// allowed padded to five characters each; for example, 40 and 100 give "40   /
				// 100".
				if (context.result.Equals(-1) || context.result.Equals(-2) || context.result.Equals(-3))
				{
					useDongle = false;
					this.Invoke(new Form1.InvokeUpdateState(UIchange_disableButton), new object[] { context.result });
				}
				else
				{
					useDongle = true;
					if (convertState != 0)
					{
						this.Invoke(new Form1.InvokeUpdateState_enable(UIchange_enableButton), new object[] { context.result.ToString().PadRight(5) + "/" + context.total.ToString().PadLeft(5) });
					}
					else
					{
						label2.Invoke(new MethodInvoker(context.UpdateLabel));
					}
				}

				// When convertState is 0 and the check failed, the controls are disabled a second
				// time with -1.
				if (convertState == 0)
				{
					if (!useDongle)
					{
						this.Invoke(new Form1.InvokeUpdateState(UIchange_disableButton), new object[] { -1 });
					}
				}

				try
				{
					// After an insert run, the four modules are unloaded and the extracted files
					// deleted. Any failure here is only logged.
					if (insert)
					{
						UnloadModule("Etoken.dll");
						UnloadModule("vcp60.dll");
						UnloadModule("vcpbroad32.dll");
						UnloadModule("vcppx32.dll");

						deleteDll();
					}
				}
				catch (Exception ex6)
				{
					Console.WriteLine(ex6.ToString());
				}
			}
		}

		/// <summary>
		/// Uses one step: type 0 lowers the failed count and type 1 raises the done count.
		/// dongle_succeed is true only if the rewritten record was saved. For example, with format
		/// 5, allowed 10 and done 8, the step is 2 and done becomes 10.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
		private void dongleMinus(int type, ref bool dongle_succeed)
		{
			dongle_succeed = false;
			int num3 = -1;
			int num4 = 0;

			try
			{

				// A null dongle means chkDongle2 opened no drive. The method returns with
				// dongle_succeed false and leaves the UI unchanged.
				if (dongle == null)
				{
					Console.WriteLine("dongleMinus , dongle is null");
					return;
				}

				string drive = createDongle.Dongle.drive;
				long dataPartitionAddress = createDongle.Dongle.DataPartitionAddress;

				byte[] array3 = new byte[4096];
				// Only the first copy at +210 is read, with the same key and IV derivation as
				// chkDongle2.
				array3 = readSector(drive, dataPartitionAddress + 210L, array3.Length);
				byte[] bytes = Encoding.Default.GetBytes("APXTAG");
				int num5 = 0;
				int i;
				for (i = 0; i < 256; i++)
				{
					if (array3[512 + i] == bytes[0] && array3[512 + i + 1] == bytes[1] && array3[512 + i + 2] == bytes[2] && array3[512 + i + 3] == bytes[3])
					{
						num5 = i;
						break;
					}
				}

				byte[] array4 = new byte[num5];
				for (i = 0; i < num5; i++)
				{
					array4[i] = array3[512 + i];
				}

				MD5CryptoServiceProvider mD5CryptoServiceProvider = new MD5CryptoServiceProvider();
				SHA256 sHA = new SHA256Managed();
				byte[] rgbKey = sHA.ComputeHash(Encoding.Default.GetBytes("36579EF1C1C9FD987185245A2BDD8EA9"));
				byte[] rgbIV = mD5CryptoServiceProvider.ComputeHash(Encoding.Default.GetBytes(getDriveData(drive)));

				string text = DecryptStringFromBytes_Aes(array4, rgbKey, rgbIV);

				char[] separator = new char[]
					{
						' ',
						',',
						'.',
						':',
						'\t'
					};
				string[] array5 = text.Split(separator);

				createDongle.Dongle.NumProcessesAllowed = Convert.ToInt32(array5[0]);
				createDongle.Dongle.NumProcessesDone = Convert.ToInt32(array5[1]);
				createDongle.Dongle.NumProcessesFailed = Convert.ToInt32(array5[2]);
				createDongle.Dongle.State = Convert.ToInt32(array5[3]);
				createDongle.Dongle.BackupTimes = Convert.ToInt32(array5[4]);
				createDongle.Dongle.RecoveryTimes = Convert.ToInt32(array5[5]);

				int num6 = 1;
				// The step is 1, or for format 5 the remaining uses capped at 3. With remaining 0
				// the step is therefore 0.
				if (this.sourceIso.format == 5)
				{
					num6 = createDongle.Dongle.NumProcessesAllowed - createDongle.Dongle.NumProcessesDone;
					if (num6 > 3)
					{
						num6 = 3;
					}
				}

				switch (type)
				{
					case 0: //error
						createDongle.Dongle.NumProcessesFailed -= num6;
						break;
					case 1: //done
						createDongle.Dongle.NumProcessesDone += num6;
						break;
				}
				// The six fields are joined with newlines and encrypted. The 4096-byte block is
				// filled with random bytes, then gets the logCount digits and tag at offset 0 and
				// the ciphertext and tag at offset 512. This is the layout chkDongle2 parses; for
				// example, logCount 7 puts "7" at byte 0 and the tag at bytes 1–6.
				string text2 = createDongle.Dongle.NumProcessesAllowed.ToString() + "\n" + createDongle.Dongle.NumProcessesDone.ToString() + "\n" + createDongle.Dongle.NumProcessesFailed.ToString() + "\n" + createDongle.Dongle.State.ToString() + "\n" + createDongle.Dongle.BackupTimes.ToString() + "\n" + createDongle.Dongle.RecoveryTimes.ToString();
				byte[] inArray = EncryptStringToBytes_Aes(text2, rgbKey, rgbIV);
				string s = createDongle.Dongle.logCount.ToString();
				byte[] x = Encoding.UTF8.GetBytes(s);
				RandomNumberGenerator random = RandomNumberGenerator.Create();
				byte[] array6 = new byte[4096];
				random.GetBytes(array6);
				for (int j = 0; j < x.Length; j++)
				{
					array6[j] = x[j];
				}

				for (int k = 0; k < bytes.Length; k++)
				{
					array6[x.Length + k] = bytes[k];
				}

				for (int l = 0; l < inArray.Length; l++)
				{
					array6[512 + l] = inArray[l];
				}

				for (int m = 0; m < bytes.Length; m++)
				{
					array6[512 + inArray.Length + m] = bytes[m];
				}

				// If the write fails, the UI is disabled with -1 and the in-memory counts are
				// adjusted. For type 0 the failed count is restored; for type 1 done is restored
				// and the step is added to failed.
				dongle_succeed = writeDongleSector(drive, dataPartitionAddress, array6);
				if (!dongle_succeed)
				{
					Console.WriteLine("write dongle data fail");
					num3 = -1;
					createDongle.Dongle.result = num3;
					if (num3.Equals(-1) || num3.Equals(-2) || num3.Equals(-3))
					{
						this.useDongle = false;
						this.Invoke(new Form1.InvokeUpdateState(UIchange_disableButton), new object[] { num3 });
					}

					switch (type)
					{
						case 0: //error
							createDongle.Dongle.NumProcessesFailed += num6;
							break;
						case 1: //done
							createDongle.Dongle.NumProcessesFailed += num6;
							createDongle.Dongle.NumProcessesDone -= num6;
							break;
					}
					return;
				}

				bool flag = true;
				// After a good write: uses remaining give the done count, a negative remainder
				// gives -1. When exactly zero remain, chkDongle2(false) runs once to reread the
				// drive and the test repeats; still zero gives -2.
				while (true)
				{
					int num7 = createDongle.Dongle.NumProcessesAllowed - createDongle.Dongle.NumProcessesDone;
					num4 = createDongle.Dongle.NumProcessesAllowed;
					int num8 = createDongle.Dongle.NumProcessesDone;
					if (num7 > 0)
					{
						num3 = num8;
						break;
					}

					if (num7 != 0)
					{
						num3 = -1;
						break;
					}

					if (!flag)
					{
						num3 = -2;
						break;
					}

					flag = false;
					chkDongle2(false);
				}
			}
			catch (UnauthorizedAccessException ex)
			{
				// This catch leaves num3 unchanged and only shows the message boxes.
				ex.ToString();
				MessageBox.Show(ex.ToString() + "System.UnauthorizedAccessException");
				string text3 = "系统权限不足";
				string caption = "系统提示";
				MessageBoxButtons buttons = MessageBoxButtons.OK;
				MessageBox.Show(text3, caption, buttons);
			}
			catch (Exception ex2)
			{
				num3 = -1;
				Console.WriteLine(ex2.ToString() + "\n Get Directory Exception of dongleMinus");
			}

			// -1 or -2 disables the controls. Any other value enables them with "done/allowed"
			// through the Minus variant of the enable callback.
			if (num3.Equals(-1) || num3.Equals(-2))
			{
				this.useDongle = false;
				this.Invoke(new Form1.InvokeUpdateState(UIchange_disableButton), new object[] { num3 });
				return;
			}

			this.useDongle = true;
			this.Invoke(new Form1.InvokeUpdateState_enable_Minus(UIchange_enableButton_Minus), new object[] { num3.ToString().PadRight(5) + "/" + num4.ToString().PadLeft(5) });
		}

		/// <summary>
		/// Reverses a step: type 0 raises the failed count and type 1 lowers the done count. The
		/// amount is 1, or 3 for format 5 with no cap. The record is written back with the same
		/// layout as dongleMinus.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
		private void donglePlus(int type)
		{
			int num3 = -1;
			int num4 = 0;

			try
			{
				// Returns with no UI change when chkDongle2 has opened no drive.
				if (dongle == null)
				{
					Console.WriteLine("dognlePlus, dongle is null");
					return;
				}

				string drive = createDongle.Dongle.drive;
				long dataPartitionAddress = createDongle.Dongle.DataPartitionAddress;

				byte[] array3 = new byte[4096];
				array3 = readSector(drive, dataPartitionAddress + 210L, array3.Length);
				byte[] bytes = Encoding.Default.GetBytes("APXTAG");
				int num5 = 0;
				int i;
				for (i = 0; i < 256; i++)
				{
					if (array3[512 + i] == bytes[0] && array3[512 + i + 1] == bytes[1] && array3[512 + i + 2] == bytes[2] && array3[512 + i + 3] == bytes[3])
					{
						num5 = i;
						break;
					}
				}

				byte[] array4 = new byte[num5];
				for (i = 0; i < num5; i++)
				{
					array4[i] = array3[512 + i];
				}

				MD5CryptoServiceProvider mD5CryptoServiceProvider = new MD5CryptoServiceProvider();
				SHA256 sHA = new SHA256Managed();
				byte[] rgbKey = sHA.ComputeHash(Encoding.Default.GetBytes("36579EF1C1C9FD987185245A2BDD8EA9"));
				byte[] rgbIV = mD5CryptoServiceProvider.ComputeHash(Encoding.Default.GetBytes(getDriveData(drive)));

				string text = DecryptStringFromBytes_Aes(array4, rgbKey, rgbIV);

				char[] separator = new char[]
				{
					' ',
					',',
					'.',
					':',
					'\t'
				};
				string[] array5 = text.Split(separator);

				createDongle.Dongle.NumProcessesAllowed = Convert.ToInt32(array5[0]);
				createDongle.Dongle.NumProcessesDone = Convert.ToInt32(array5[1]);
				createDongle.Dongle.NumProcessesFailed = Convert.ToInt32(array5[2]);
				createDongle.Dongle.State = Convert.ToInt32(array5[3]);
				createDongle.Dongle.BackupTimes = Convert.ToInt32(array5[4]);
				createDongle.Dongle.RecoveryTimes = Convert.ToInt32(array5[5]);

				int num6 = 1;
				if (this.sourceIso.format == 5)
				{
					num6 = 3;
				}

				switch (type)
				{
					case 0: //error
						createDongle.Dongle.NumProcessesFailed += num6;
						break;
					case 1: //done
						createDongle.Dongle.NumProcessesDone -= num6;
						break;
				}
				string text2 = createDongle.Dongle.NumProcessesAllowed.ToString() + "\n" + createDongle.Dongle.NumProcessesDone.ToString() + "\n" + createDongle.Dongle.NumProcessesFailed.ToString() + "\n" + createDongle.Dongle.State.ToString() + "\n" + createDongle.Dongle.BackupTimes.ToString() + "\n" + createDongle.Dongle.RecoveryTimes.ToString();
				byte[] inArray = EncryptStringToBytes_Aes(text2, rgbKey, rgbIV);
				string s = createDongle.Dongle.logCount.ToString();
				byte[] x = Encoding.UTF8.GetBytes(s);
				RandomNumberGenerator random = RandomNumberGenerator.Create();
				byte[] array6 = new byte[4096];
				random.GetBytes(array6);
				for (int j = 0; j < x.Length; j++)
				{
					array6[j] = x[j];
				}

				for (int k = 0; k < bytes.Length; k++)
				{
					array6[x.Length + k] = bytes[k];
				}

				for (int l = 0; l < inArray.Length; l++)
				{
					array6[512 + l] = inArray[l];
				}

				for (int m = 0; m < bytes.Length; m++)
				{
					array6[512 + inArray.Length + m] = bytes[m];
				}

				// A failed write is only logged. The in-memory counts keep the changed values and
				// the method goes on.
				bool flag = writeDongleSector(drive, dataPartitionAddress, array6);
				if (!flag)
				{
					Console.WriteLine("write dongle data fail");
				}

				// Only type 1 computes a display result. For type 0, num3 stays -1, and the code
				// below returns without touching the UI.
				if (type == 1)
				{
					int num7 = createDongle.Dongle.NumProcessesAllowed - createDongle.Dongle.NumProcessesDone;
					num4 = createDongle.Dongle.NumProcessesAllowed;
					int num8 = createDongle.Dongle.NumProcessesDone;
					if (num7 > 0)
					{
						num3 = num8;
					}
					else
					{
						num3 = -1;
					}
				}
			}
			catch (UnauthorizedAccessException ex)
			{
				ex.ToString();
				MessageBox.Show(ex.ToString() + "System.UnauthorizedAccessException");
				string text3 = "系统权限不足";
				string caption = "系统提示";
				MessageBoxButtons buttons = MessageBoxButtons.OK;
				MessageBox.Show(text3, caption, buttons);
			}
			catch (Exception ex2)
			{
				num3 = -1;
				Console.WriteLine(ex2.ToString() + "\n Get Directory Exception of donglePlus");
			}

			// For type 1, -1 disables the controls; any other value enables them with
			// "done/allowed".
			if (num3.Equals(-1))
			{
				if (type == 1)
				{
					this.Invoke(new Form1.InvokeUpdateState(UIchange_disableButton), new object[] { num3 });
				}
				return;
			}

			if (type == 1)
			{
				this.Invoke(new Form1.InvokeUpdateState_enable(UIchange_enableButton), new object[] { num3.ToString().PadRight(5) + "/" + num4.ToString().PadLeft(5) });
			}
		}
		#endregion
	}
}
