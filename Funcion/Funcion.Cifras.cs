using System;





using System.Data.SqlClient;

using System.Windows.Forms;

using Microsoft.VisualBasic;

namespace Funcion
{
	public partial class Funcion
	{
		public static string NumeroaLetras2(decimal vnum)
		{
			string grupo = null;
			decimal _num = vnum;

			object[] t2 = new object[10];
			object[] t3 = new object[10];
			object[] t4 = new object[16];
			object[] t5 = new object[10];
			object[] t6 = new object[5];

			t2[1] = "UN ";
			t2[2] = "DOS ";
			t2[3] = "TRES ";
			t2[4] = "CUATRO ";
			t2[5] = "CINCO ";
			t2[6] = "SEIS ";
			t2[7] = "SIETE ";
			t2[8] = "OCHO ";
			t2[9] = "NUEVE ";
			t3[1] = "DIEZ ";
			t3[2] = "VEINTE ";
			t3[3] = "TREINTA ";
			t3[4] = "CUARENTA ";
			t3[5] = "CINCUENTA ";
			t3[6] = "SESENTA ";
			t3[7] = "SETENTA ";
			t3[8] = "OCHENTA ";
			t3[9] = "NOVENTA ";
			t4[11] = "ONCE ";
			t4[12] = "DOCE ";
			t4[13] = "TRECE ";
			t4[14] = "CATORCE ";
			t4[15] = "QUINCE ";
			t5[1] = "CIENTO ";
			t5[2] = "DOSCIENTOS ";
			t5[3] = "TRESCIENTOS ";
			t5[4] = "CUATROCIENTOS ";
			t5[5] = "QUINIENTOS ";
			t5[6] = "SEISCIENTOS ";
			t5[7] = "SETECIENTOS ";
			t5[8] = "OCHOCIENTOS ";
			t5[9] = "NOVECIENTOS ";
			t6[1] = "";
			t6[2] = "MIL ";
			t6[3] = "MILLONES ";
			t6[4] = "MIL ";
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

									Resultado += t5[(int)(System.Math.Round(Conversion.Val(grupo.Substring(0,1))))];
								if(grupo.Substring(1,2) == "00")
								{
									salir = true;
									break;
								}

								break;
							case 2:
								if(Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 1)) != 0)
								{
									if(Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 2)) > 10 && Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 2)) < 16)
									{


										Resultado += t4[(int)(System.Math.Round(Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 2))))];
										salir = true;
										break;
									}
									else 

										Resultado += t3[(int)(System.Math.Round(Conversion.Val(grupo.Substring((int)(largoGrupo - 2), 1))))];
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
								if(Conversion.Val(grupo.Substring((int)(largoGrupo - 1), 1)) == 1 && i == 1)
									Resultado += "UNO ";
								else 

									Resultado += t2[(int)(System.Math.Round(Conversion.Val(grupo.Substring((int)(largoGrupo - 1), 1))))];

								break;
						}
						j--;
					}



					if(i == 4 && Conversion.Val(grupo) == 1)
						Resultado += "MIL ";
					else 
					{
						if(i == 3 && Conversion.Val(grupo) == 1)
							Resultado += "MILLON ";
						else 

							Resultado += t6[(int)i];
					}
				}
				else if(i == 3 && Conversion.Val(grupoMilMillones) != 0)
					Resultado += t6[3];
			}

			if(_num != Conversion.Int(_num))
			{



				_num = Math.Round((_num - Conversion.Int(_num)) * 100, 0);


				Resultado += "CON " + AllTrim(Conversion.Str(_num)) + "/100";
			}

			return Resultado;
		}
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
