/*
 * Converts numbers into document text. NumeroaLetras2 writes a decimal amount as upper-case
 * Spanish words with the cents as a fraction, and Ponerpuntos inserts dots between groups of three
 * digits in a numeric string.
 */
using System;





using System.Data.SqlClient;

using System.Windows.Forms;

using Microsoft.VisualBasic;

namespace Funcion
{
	public partial class Funcion
	{
		/// <summary>
		/// Splits the integer part into groups of three digits from the right, at most four groups,
		/// and spells each group from the tables below, followed by its scale word, highest group
		/// first. A number of more than twelve digits matches no case and gives no words for its
		/// integer part; zero also gives none.
		/// </summary>
		public static string NumeroaLetras2(decimal vnum)
		{
			string grupo = null;
			decimal _num = vnum;

			object[] vNumeros = new object[10];
			object[] vDecenas = new object[10];
			object[] vEspeciales = new object[16];
			object[] vCentenas = new object[10];
			object[] vTiraLetras = new object[5];

			vNumeros[1] = "UN ";
			vNumeros[2] = "DOS ";
			vNumeros[3] = "TRES ";
			vNumeros[4] = "CUATRO ";
			vNumeros[5] = "CINCO ";
			vNumeros[6] = "SEIS ";
			vNumeros[7] = "SIETE ";
			vNumeros[8] = "OCHO ";
			vNumeros[9] = "NUEVE ";
			vDecenas[1] = "DIEZ ";
			vDecenas[2] = "VEINTE ";
			vDecenas[3] = "TREINTA ";
			vDecenas[4] = "CUARENTA ";
			vDecenas[5] = "CINCUENTA ";
			vDecenas[6] = "SESENTA ";
			vDecenas[7] = "SETENTA ";
			vDecenas[8] = "OCHENTA ";
			vDecenas[9] = "NOVENTA ";
			vEspeciales[11] = "ONCE ";
			vEspeciales[12] = "DOCE ";
			vEspeciales[13] = "TRECE ";
			vEspeciales[14] = "CATORCE ";
			vEspeciales[15] = "QUINCE ";
			vCentenas[1] = "CIENTO ";
			vCentenas[2] = "DOSCIENTOS ";
			vCentenas[3] = "TRESCIENTOS ";
			vCentenas[4] = "CUATROCIENTOS ";
			vCentenas[5] = "QUINIENTOS ";
			vCentenas[6] = "SEISCIENTOS ";
			vCentenas[7] = "SETECIENTOS ";
			vCentenas[8] = "OCHOCIENTOS ";
			vCentenas[9] = "NOVECIENTOS ";
			vTiraLetras[1] = "";
			vTiraLetras[2] = "MIL ";
			vTiraLetras[3] = "MILLONES ";
			vTiraLetras[4] = "MIL ";
			long i;
			long j;
			long sinY;
			bool salir;

			vnum = Conversion.Int(vnum);

			string cifras;
			long largo;
			long largoGrupo;

			cifras = Conversion.Str(vnum).TrimStart();

			largo = Strings.Len(cifras);

			long grupos = 0;
			string grupoUnidades = "   ";
			string grupoMiles = "   ";
			string grupoMillones = "   ";
			string grupoMilMillones = "   ";
			string Resultado = "";
			largo = Strings.Len(cifras);

			switch(largo)
			{
				case 1:
				case 2:
				case 3:
					grupos = 1;
					grupoUnidades = cifras;
					break;
				case 4:
				case 5:
				case 6:
					grupos = 2;
					grupoMiles = cifras.Substring(0,(int)(largo - 3));
					grupoUnidades = Strings.Right(cifras,3);
					break;
				case 7:
				case 8:
				case 9:
					grupos = 3;
					grupoMillones = cifras.Substring(0,(int)(largo - 6));
					grupoMiles = cifras.Substring((int)(largo - 6), 3);
					grupoUnidades = Strings.Right(cifras,3);
					break;
				case 10:
				case 11:
				case 12:
					grupos = 4;
					grupoMilMillones = cifras.Substring(0,(int)(largo - 9));
					grupoMillones = cifras.Substring((int)(largo - 9), 3);
					grupoMiles = cifras.Substring((int)(largo - 6), 3);
					grupoUnidades = Strings.Right(cifras,3);
					break;
			}


			// Worked example for 1250: the groups are "1" and "250". "1" gives "UN " plus "MIL ".
			// "250" gives "DOSCIENTOS ", then "CINCUENTA ", and stops on the zero units. The
			// result is "UN MIL DOSCIENTOS CINCUENTA ".
			for(i = grupos;i >= 1;i--)
			{

				switch(i)
				{
					case 4:
						grupo = grupoMilMillones;
						break;
					case 3:
						grupo = grupoMillones;
						break;
					case 2:
						grupo = grupoMiles;
						break;
					case 1:
						grupo = grupoUnidades;
						break;
				}

				largoGrupo = Strings.Len(grupo);
				sinY = 0;
				salir = false;

				if(Conversion.Val(grupo) != 0)
				{
					j = largoGrupo;
					while(j > 0 && !salir)
					{

						switch(j)
						{
							case 3:
								if(Conversion.Val(grupo) == 100)
								{
									Resultado += "CIEN ";
									salir = true;
									break;
								}
								else 

									Resultado += vCentenas[(int)(System.Math.Round(Conversion.Val(grupo.Substring(0,1))))];
								if(grupo.Substring(1,2) == "00")
								{
									salir = true;
									break;
								}

								break;
							// A zero tens digit sets sinY so that no "Y" comes before the units,
							// as in "CIENTO CINCO". Values 11 to 15 take their own word, while 16
							// to 19 come out as "DIEZ Y SEIS" and so on.
							case 2:
								if(Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 1)) != 0)
								{
									if(Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 2)) > 10 && Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 2)) < 16)
									{


										Resultado += vEspeciales[(int)(System.Math.Round(Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 2))))];
										salir = true;
										break;
									}
									else 

										Resultado += vDecenas[(int)(System.Math.Round(Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 1))))];
									if(grupo.Substring((int)(largoGrupo - 1), 1) == "0")
									{
										salir = true;
										break;
									}
								}
								else{sinY = 1;}
								break;
							case 1:
								if(Conversion.Val(grupo) > 9 && sinY == 0)
									Resultado += "Y ";
								// Units of 1 read "UNO" only in the last group; in higher groups
								// they read "UN", as in "VEINTE Y UN MIL".
								if(Conversion.Val(grupo.Substring((int)(largoGrupo - 1), 1)) == 1 && i == 1)
									Resultado += "UNO ";
								else 

									Resultado += vNumeros[(int)(System.Math.Round(Conversion.Val(grupo.Substring((int)(largoGrupo - 1), 1))))];

								break;
						}
						j--;
					}



					// A millions group equal to 1 takes "MILLON". When the millions group is zero
					// but a thousand-millions group exists, "MILLONES" is still written, so
					// 5000000000 reads "CINCO MIL MILLONES ".
					if(i == 4 && Conversion.Val(grupo) == 1)
						Resultado += "MIL ";
					else 
					{
						if(i == 3 && Conversion.Val(grupo) == 1)
							Resultado += "MILLON ";
						else 

							Resultado += vTiraLetras[(int)i];
					}
				}
				else if(i == 3 && Conversion.Val(grupoMilMillones) != 0)
					Resultado += vTiraLetras[3];
			}

			if(_num != Conversion.Int(_num))
			{



				// The fraction is scaled to hundredths and rounded, so 12.5 ends in "CON 50/100",
				// and a fraction of .999 becomes "CON 100/100".
				_num = Math.Round((_num - Conversion.Int(_num)) * 100, 0);


				Resultado += "CON " + AllTrim(Conversion.Str(_num)) + "/100";
			}

			return Resultado;
		}
		/// <summary>
		/// Inserts a dot every three characters counting from the right, so "1234567" becomes
		/// "1.234.567", and strings under four characters come back unchanged. If the character
		/// that would precede a dot is a space or a minus, it returns the string as built so far,
		/// which keeps "-123" as it is. Each dot goes to the left of the current index, so the
		/// positions still to be visited stay on the original characters.
		/// </summary>
		public string Ponerpuntos(string _cifra)
		{
			if(_cifra.Length < 4)
				return _cifra;



			int _narriba, _largo;

			_narriba = 1;

			_largo = _cifra.Length;

			for(int _i = _largo;_i >= 2 ;_i--)
			{
				if(_narriba == 3)
				{
					if(_cifra.Substring(_i - 2, 1) == " " || _cifra.Substring(_i - 2, 1) == "-")
						return _cifra;
					_cifra = _cifra.Substring(0, _i - 1) + "." + _cifra.Substring(_i - 1, _cifra.Length - (_i - 1));
					_narriba = 1;
				}
				else 

					_narriba = _narriba + 1;
			}
			return _cifra;
		}
	}
}
